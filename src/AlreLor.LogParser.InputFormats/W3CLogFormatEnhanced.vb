' Turns W3C-style text logs into records, either from a field list given in HeaderFields or from
' field names found in the files. InitValueExtractor first scans every input stream for a
' "Fields:" line, falling back to a built-in list, and then builds a composite extractor over
' those names. When IncludeAdditionalFields is set, it also adds calculated fields for date-time,
' client address and port, and parsed user agent. GetEntries then reopens the same streams and
' yields record lines, skipping comments and the header row, while it updates the per-stream
' position properties. The user-agent helpers share two class-wide caches of up to 10000 entries.
Imports System.ComponentModel
Imports AlreLor.InputOutput
Imports AlreLor.InputOutput.ValueExtractors
Public Class W3CLogFormatEnhanced
    Inherits MultiFileReaderInputContextBase


    ''' <summary>
    ''' With IncludeFullRecord False, GetEntries leaves FullRecord unset unless a caller turns it
    ''' back on.
    ''' </summary>
    Public Sub New()
        Me.IncludeFullRecord = False
    End Sub


    ''' <summary>
    ''' Each enumeration calls GetEntries afresh, so every stream is reopened and read from its
    ''' start.
    ''' </summary>
    Public Overrides Function GetEnumerator() As IEnumerator
        Return Me.GetEntries.GetEnumerator
    End Function


    Public Overrides Function GetInputTypeCode() As String
        Return "W3C"
    End Function


    ''' <summary>
    ''' Re-declared with protected access; the getter and setter only forward to the base property,
    ''' so both names read and write the same value.
    ''' </summary>
    Protected Overloads Property TextReaderOptions As AdvancedTextReaderOptions
        Get
            Return MyBase.TextReaderOptions
        End Get
        Set(value As AdvancedTextReaderOptions)
            MyBase.TextReaderOptions = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the base value that GetEntries checks to choose between TextRecordConfiguration
    ''' and a plain single-line record reader.
    ''' </summary>
    Protected Overloads Property EnableAdvancedRecordConfiguration As Boolean
        Get
            Return MyBase.EnableAdvancedRecordConfiguration
        End Get
        Set(value As Boolean)
            MyBase.EnableAdvancedRecordConfiguration = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the base configuration; InitValueExtractor always scans headers with it, while
    ''' GetEntries uses it only when EnableAdvancedRecordConfiguration is True.
    ''' </summary>
    Protected Overloads Property TextRecordConfiguration As RecordTextReaderOptions
        Get
            Return MyBase.TextRecordConfiguration
        End Get
        Set(value As RecordTextReaderOptions)
            MyBase.TextRecordConfiguration = value
        End Set
    End Property


    ''' <summary>
    ''' Defaults split on spaces, treat "..." and [...] as quoted values, and mark the first record
    ''' as a header, which GetEntries then skips.
    ''' </summary>
    <Description("Delimiter settings. Record lines are parsed using these settings.")>
    <Category("1. Parsing options")>
    <TypeConverter("AlreLor.WinForms.PropertyGrid.PropertyHelper_CommandLineParamsTypeExpander, AlreLor.WinForms")>
    Public Property DelimiterOptions As New DelimitedFieldsValueExtractor.Options With {
        .DelimiterCharacter = "space",
        .QuoteCharacter = """",
        .HasHeaderRow = True,
        .StartQuoteCharacters = "[",
        .EndQuoteCharacter = "]"
    }


    ''' <summary>
    ''' Used as a prefix in two places: GetEntries skips lines that start with it, and
    ''' InitValueExtractor appends "Fields:" to it to find the header line, so "#" gives "#Fields:".
    ''' </summary>
    <Description("Lines starting with this string are comments. By default W3C comment char is #.")>
    <Category("1. Parsing options")>
    <DefaultValue("#")>
    Public Property CommentIndicator As String = "#"


    ''' <summary>
    ''' Any value other than "auto" that isn't blank or whitespace is used as the field list as
    ''' written, and the streams are not scanned for headers.
    ''' </summary>
    <Description("Set to auto to automatically try to detect headers if there is no #Fields line in log files Otherwise set the field names separated by custom delimiter or space.")>
    <Category("1. Parsing options")>
    <DefaultValue("auto")>
    Public Property HeaderFields As String = "auto"


    ''' <summary>
    ''' Gates all calculated fields; when False, none of the lookups in InitValueExtractor's second
    ''' half run.
    ''' </summary>
    <Description("Expand fields in list of calculated fields. If you want to exclude some field, leave it blank.")>
    <Category("5. Additional fields")>
    <DefaultValue(False)>
    Public Property IncludeAdditionalFields As Boolean = False


    ''' <summary>
    ''' When no field has this name, no parsed user-agent field is added.
    ''' </summary>
    <Description("Use this field value as user-agent string to parse and extract information about device, name, bot, OS, etc... Leave it blank to ignore.")>
    <Category("5. Additional fields")>
    <DefaultValue("cs(User-Agent)")>
    Public Property FieldNameUserAgent As String = "cs(User-Agent)"


    ''' <summary>
    ''' Chooses the DeviceDetector-based parser instead of the UAParser-based one; both write to the
    ''' same output field name.
    ''' </summary>
    <Description("If true, more detailed information will be extracted from user-agent field, but it may be much slower for large datasets so use this carefully.")>
    <Category("5. Additional fields")>
    <DefaultValue(False)>
    Public Property DetailedUserAgentInfo As Boolean = False


    ''' <summary>
    ''' The named field feeds both the address and the port calculated fields; when no field has
    ''' this name, neither is added.
    ''' </summary>
    <Description("WARNING: use this carefully on large datasets (some calculated fields may significantly affects performance). Use this field value as client-IP address string to separate address and port number if combined. Leave it blank to ignore.")>
    <Category("5. Additional fields")>
    <DefaultValue("User-Client-IP")>
    Public Property FieldNameClientIP As String = "User-Client-IP"


    ''' <summary>
    ''' Must settle the final field list before the extractor is built, because calculated fields
    ''' find their source columns by index in that list.
    ''' </summary>
    Protected Overrides Sub InitValueExtractor()

        Dim reader = Me.TextRecordConfiguration
        ' Counts the data and fields lines seen in the current stream so that the header search
        ' gives up after about 100 of them.
        Dim lineLimit As Integer = 1
        Dim fieldsIndicator As String = Me.CommentIndicator & "Fields:"
        Dim fieldList As String = Nothing


        ' Blank, whitespace or "auto" all lead to the scanning branch.
        If Me.HeaderFields <> "auto" And Not String.IsNullOrWhiteSpace(Me.HeaderFields) Then
            'Manually specified list of field names
            fieldList = Me.HeaderFields
        Else
            'Default fields, replaced by the fields line if one is found
            fieldList = "date time s-sitename s-ip cs-method cs-uri-stem cs-uri-query s-port cs-username c-ip cs(User-Agent) cs(Cookie) cs-host sc-status sc-substatus sc-win32-status sc-bytes cs-bytes User-Client-IP"

            ' Every stream is scanned, and each "Fields:" line found replaces the list, so the
            ' last stream that has one decides the field names for all streams.
            For Each sFile In StreamFactory.GetStreams(Me.From, Me.Recurse)
                lineLimit = 1
                ' Disposes each stream after its scan; GetEntries later gets new streams from
                ' StreamFactory.
                Using sFile.Item2
                    'Open Text Reader
                    Using atr As New AdvancedTextReader(sFile.Item2, Me.TextReaderOptions)
                        ' The header scan always uses TextRecordConfiguration, even when
                        ' GetEntries would read with plain single-line records.
                        Using rtr As New RecordTextReader(atr, reader)
                            Dim sLine As String = Nothing
                            Do
                                sLine = rtr.ReadLine
                                ' Continue For leaves the Using blocks, so the readers and the
                                ' stream are disposed before the next stream is opened.
                                If sLine Is Nothing Then
                                    'We are at the end of file, continue with the next one
                                    Continue For

                                ElseIf sLine.StartsWith(Me.CommentIndicator) AndAlso Not sLine.StartsWith(fieldsIndicator) Then
                                    'Skip other comment lines

                                Else
                                    If fieldList Is Nothing Then
                                        fieldList = sLine
                                    End If

                                    ' The counter is reset for each file, and both data lines and
                                    ' #Fields lines count.
                                    ' It starts at 1, so the 100th such line pushes it to 101 and
                                    ' ends that file without being used.
                                    lineLimit += 1
                                    ' The fields line is checked only after the limit test, so a
                                    ' fields line that arrives as the 100th counted line is
                                    ' ignored.
                                    If lineLimit > 100 Then
                                        'Stop reading this file
                                        Continue For

                                    ElseIf sLine.StartsWith(fieldsIndicator) Then
                                        'Found the header
                                        fieldList = sLine.Substring(fieldsIndicator.Length + 1) 'Skip the separator after the indicator
                                        ' One fields line per stream is enough, so the scan moves
                                        ' on to the next stream.
                                        Continue For

                                    End If
                                End If
                            Loop
                        End Using
                    End Using
                End Using
            Next
        End If

        ' With the "tab" delimiter, a space-separated list is made to match the data, so "date
        ' time c-ip" becomes tab-separated. A list that already contains a tab is left unchanged.
        If Me.DelimiterOptions.DelimiterCharacter = "tab" AndAlso Not fieldList.Contains(vbTab) Then
            fieldList = fieldList.Replace(" ", Me.DelimiterOptions.GetDelimiterChar)
        End If

        ' Column names, splitting rules and Culture-based value conversion all go to this
        ' extractor, so the field list built above fixes the column order.
        Dim bddelimiter = New AlreLor.InputOutput.ValueExtractors.LogW3CValueExtractor(Me.DelimiterOptions, fieldList, Me.Culture)
        ' These names are reserved for the record metadata columns that the reader itself
        ' supplies.
        bddelimiter.ReservedFieldNames.AddRange({"RecordIndex", "FullRecord", "StreamRecordIndex", "StreamLineNumber", "StreamName"})


        ' The single W3C extractor is wrapped in a composite so that calculated fields can be
        ' added next to the parsed columns.
        Dim ext As CompositeValueExtractor = New CompositeValueExtractor
        ext.ValueExtractors.Add(bddelimiter)
        ' Init runs before the GetFieldIndex lookups below, which query the composite.
        ext.Init()
        Me.ValueExtractor = ext

        If Me.IncludeAdditionalFields Then
            'now add all the additional fields to the list of fields

            Dim indexDATE As Int32 = ext.GetFieldIndex("date")
            Dim indexTime As Int32 = ext.GetFieldIndex("time")
            ' The combined field needs both columns; a missing one, with index -1, skips the field
            ' entirely.
            If indexDATE >= 0 AndAlso indexTime >= 0 Then
                ' Merges the date and time columns: for a date value with time 13:45:10, the
                ' result is that day at 13:45:10. With only one of the two present, that value is
                ' returned alone, and with neither the result is Nothing.
                Dim fullDateTimeField As New CalculatedField("Date-Time", GetType(DateTime),
                                                                 Function(v, o)
                                                                     Try
                                                                         ' Any conversion error in either value is caught
                                                                         ' below, and the field is then Nothing for that
                                                                         ' record.
                                                                         Dim dde As DateTime? = v.GetValue(indexDATE)
                                                                         Dim d = CType(v.GetValue(indexTime), TimeSpan?)

                                                                         If Not dde.HasValue AndAlso Not d.HasValue Then
                                                                             Return Nothing
                                                                         ElseIf Not d.HasValue Then
                                                                             Return dde
                                                                         ElseIf Not dde.HasValue Then
                                                                             Return d
                                                                         Else
                                                                             Return dde.Value.Date + d.Value
                                                                         End If
                                                                     Catch ex As Exception
                                                                     End Try
                                                                     Return Nothing
                                                                 End Function)
                ext.CalculatedFields.Add(fullDateTimeField)
            End If

            ' Address and port are both taken from this one column, whose index is captured by the
            ' two lambdas.
            Dim indexClientIP As Int32 = ext.GetFieldIndex(Me.FieldNameClientIP)
            If indexClientIP >= 0 Then
                Dim clientIPAddress As New CalculatedField("User-Client-IP-Address", GetType(String),
                                                             Function(v, o)
                                                                 Try
                                                                     Dim fieldClient As String = v.GetValue(indexClientIP)
                                                                     If String.IsNullOrWhiteSpace(fieldClient) Then
                                                                         Return Nothing
                                                                     Else
                                                                         ' A single ":", or one after "]", splits the value, so
                                                                         ' "host:443" gives "host", and any other value is
                                                                         ' returned whole.
                                                                         Dim ix As Int32 = fieldClient.LastIndexOf(":")
                                                                         ' For "[x:y]:8080", the last ':' is at 5 and ']' is
                                                                         ' at 4, so the result is "[x:y]". For "x:y:z", there
                                                                         ' are several colons and no ']', so the value is
                                                                         ' returned as is.
                                                                         If ix >= 0 AndAlso (fieldClient.IndexOf(":") = ix OrElse fieldClient.LastIndexOf("]") = ix - 1) Then
                                                                             Return fieldClient.Substring(0, ix)
                                                                         Else
                                                                             Return fieldClient
                                                                         End If
                                                                     End If

                                                                 Catch ex As Exception
                                                                 End Try
                                                                 Return Nothing
                                                             End Function)
                ext.CalculatedFields.Add(clientIPAddress)

                ' Uses the same split test as the address field, so the port is found only when
                ' the address part was cut off.
                Dim clientIPPort As New CalculatedField("User-Client-IP-Port", GetType(Int32?),
                                                             Function(v, o)
                                                                 Try
                                                                     Dim fieldClient As String = v.GetValue(indexClientIP)
                                                                     If String.IsNullOrWhiteSpace(fieldClient) Then
                                                                         Return Nothing
                                                                     Else
                                                                         Dim ix As Int32 = fieldClient.LastIndexOf(":")
                                                                         If ix >= 0 AndAlso (fieldClient.IndexOf(":") = ix OrElse fieldClient.LastIndexOf("]") = ix - 1) Then
                                                                             ' A non-numeric tail such as "host:abc" makes
                                                                             ' Int32.Parse throw, and the catch turns that into
                                                                             ' Nothing.
                                                                             Return Int32.Parse(fieldClient.Substring(ix + 1))
                                                                         Else
                                                                             Return Nothing
                                                                         End If
                                                                     End If

                                                                 Catch ex As Exception
                                                                 End Try
                                                                 Return Nothing
                                                             End Function)
                ext.CalculatedFields.Add(clientIPPort)
            End If

            Dim indexUserAgent As Int32 = ext.GetFieldIndex(Me.FieldNameUserAgent)

            If indexUserAgent >= 0 Then
                'add ParsedUserAgent field
                Dim calcUserAgent As New CalculatedField("User-Agent-Parsed", GetType(String),
                                                             Function(v, o)
                                                                 Try
                                                                     Dim useragent As String = v.GetValue(indexUserAgent)
                                                                     ' Blank values give Nothing, and repeated strings
                                                                     ' are served from the shared cache.
                                                                     Return Me.GetUserAgentString(useragent)
                                                                 Catch ex As Exception
                                                                 End Try
                                                                 Return Nothing
                                                             End Function)

                ' Both lambdas share one output name, and only one is added, chosen by
                ' DetailedUserAgentInfo, so the column always has the same name.
                Dim calcUserAgentDDN As New CalculatedField("User-Agent-Parsed", GetType(String),
                                                             Function(v, o)
                                                                 Try
                                                                     Dim useragent As String = v.GetValue(indexUserAgent)
                                                                     Return Me.GetUserAgentStringDDN(useragent)
                                                                 Catch ex As Exception
                                                                 End Try
                                                                 Return Nothing
                                                             End Function)


                If Not Me.DetailedUserAgentInfo Then
                    ext.CalculatedFields.Add(calcUserAgent)

                Else
                    ext.CalculatedFields.Add(calcUserAgentDDN)

                End If
            End If
        End If

    End Sub


    'Caches are shared, so all instances benefit from them
    Private Shared m_uaCache As New Dictionary(Of String, String)
    ''' <summary>
    ''' This cache is kept apart from m_uaCache because the two parsers format their results
    ''' differently, so results for the same user agent differ between the two modes.
    ''' </summary>
    Private Shared m_uaCacheDD As New Dictionary(Of String, String)
    ''' <summary>
    ''' The detector is built on first use for each instance and then reused for every record, with
    ''' SetUserAgent called again for each one.
    ''' </summary>
    Private m_deviceDetector As Lazy(Of DeviceDetectorNET.DeviceDetector) = New Lazy(Of DeviceDetectorNET.DeviceDetector)(
                                                    Function()
                                                        ' These methods must be called before SetUserAgent.
                                                        Dim detector As New DeviceDetectorNET.DeviceDetector("")
                                                        detector.SetCache(New DeviceDetectorNET.Cache.DictionaryCache())
                                                        detector.SetRegexEngine(New DeviceDetectorNET.RegexEngine.MSRegexCompiledEngine)
                                                        ' Shared call, so the setting applies to all
                                                        ' DeviceDetector instances in the process.
                                                        DeviceDetectorNET.DeviceDetector.SetVersionTruncation(-1)

                                                        Return detector
                                                    End Function)
    ''' <summary>
    ''' Builds the default parser once per instance, on first use, with compiled regular
    ''' expressions.
    ''' </summary>
    Private m_UserAgentParser As New Lazy(Of UAParser.Parser)(Function() UAParser.Parser.GetDefault(New UAParser.ParserOptions() With {.UseCompiledRegex = True}))

    ''' <summary>
    ''' Builds a "key=value;" string from DeviceDetector results. Blank input returns Nothing and is
    ''' not cached, while a failed parse caches and returns Nothing.
    ''' </summary>
    Private Function GetUserAgentStringDDN(ua As String) As String
        If String.IsNullOrWhiteSpace(ua) Then
            Return Nothing
        End If

        Dim s As String = Nothing
        If m_uaCacheDD.TryGetValue(ua, s) Then
            Return s
        End If

        ' The detector is stateful, so SetUserAgent must come before Parse and before every Get
        ' call below.
        m_deviceDetector.Value.SetUserAgent(ua)

        m_deviceDetector.Value.Parse() 'Parsing userAgent string
        If m_deviceDetector.Value.IsParsed() Then
            Dim sb As New System.Text.StringBuilder()

            If Not m_deviceDetector.Value.IsBot() Then
                Dim clientResult = m_deviceDetector.Value.GetClient()
                Dim osResult = m_deviceDetector.Value.GetOs()
                Dim deviceName = m_deviceDetector.Value.GetDeviceName()
                Dim brand = m_deviceDetector.Value.GetBrandName()
                Dim model = m_deviceDetector.Value.GetModel()

                If clientResult.Success Then
                    sb.Append("Client")
                    sb.Append(clientResult.ToString())
                    ' Client text is turned into flat keys: a text shaped like "Name: X; \r\n
                    ' Type: Y;" becomes "ClientName=X;ClientType=Y;" after the newline breaks and
                    ' ": " are replaced.
                    sb.Replace("; " & vbCrLf & " ", ";Client")
                    sb.Replace(";" & vbCrLf & " ", ";Client")
                    sb.Replace(": ", "=")
                End If
                If osResult.Success Then
                    sb.Append("OS")
                    sb.Append(osResult.ToString())
                    ' These replacements run over the whole builder, but client text is already
                    ' flattened by then, so only the OS text changes.
                    sb.Replace("; " & vbCrLf & " ", ";OS")
                    sb.Replace(";" & vbCrLf & " ", ";OS")
                    sb.Replace(": ", "=")
                End If

                If Not String.IsNullOrEmpty(deviceName) Then
                    ' Any ';' inside a value is replaced by '+', so it can't be read as a
                    ' separator.
                    sb.Append(String.Format("Device={0};", deviceName.ToString.ToString().Replace(";", "+")))

                End If
                If Not String.IsNullOrEmpty(brand) Then
                    sb.Append(String.Format("DeviceBrand={0};", brand.ToString.ToString().Replace(";", "+")))

                End If
                If Not String.IsNullOrEmpty(model) Then
                    sb.Append(String.Format("DeviceModel={0};", model.ToString.ToString().Replace(";", "+")))

                End If

            Else
                Dim botInfo = m_deviceDetector.Value.GetBot()
                If botInfo.Success Then
                    sb.Append("Bot=")
                    ' Bots get only a "Bot=" entry; device and OS details are not collected for
                    ' them.
                    sb.Append(botInfo.ToString().Replace(";", "+"))
                    sb.Append(";")
                End If
            End If

            ' IsBot is appended only when some detail was found, so a result with nothing in it
            ' leaves s as Nothing.
            If sb.Length > 0 Then
                sb.Append(String.Format("IsBot={0};", m_deviceDetector.Value.IsBot())) ' method for verifying if the useragent is a bot or not
                s = sb.ToString
            End If
        End If

        'Limit the cache size
        If m_uaCacheDD.Count >= 10000 Then m_uaCacheDD.Remove(m_uaCacheDD.Keys.ElementAtOrDefault(CInt(DateTime.Now.Ticks Mod m_uaCacheDD.Count)))
        ' Once 10000 entries are held, one entry is removed first, at position Ticks mod Count,
        ' for example position 1234 when Ticks ends in ...1234 with Count 10000. The key being
        ' added is known to be absent, because the lookup above missed.
        m_uaCacheDD.Add(ua, s)
        Return s

    End Function


    ''' <summary>
    ''' UAParser-based version of the string; uses the same cache-then-parse pattern and the same
    ''' size limit as GetUserAgentStringDDN.
    ''' </summary>
    Private Function GetUserAgentString(ua As String) As String
        If String.IsNullOrWhiteSpace(ua) Then
            Return Nothing
        End If

        Dim s As String = Nothing
        If m_uaCache.TryGetValue(ua, s) Then
            Return s
        End If

        Dim browser = m_UserAgentParser.Value.Parse(ua)
        If browser IsNot Nothing Then
            Dim sb As New System.Text.StringBuilder()
            With browser
                ' A family of "Other" means UAParser did not recognise the client, so no client
                ' entries are written.
                If .UA.Family?.Equals("Other") <> True Then
                    sb.Append($"ClientName={ .UA.Family.Replace(";", "+")};")
                    If Not String.IsNullOrWhiteSpace(.UA.Major) Then
                        ' Versions are joined with dots, so Major 10, Minor 0, Patch 1 gives
                        ' "ClientVersion=10.0.1;".
                        sb.Append($"ClientVersion={ .UA.Major}")
                        If Not String.IsNullOrWhiteSpace(.UA.Minor) Then
                            sb.Append($".{ .UA.Minor}")
                        End If
                        If Not String.IsNullOrWhiteSpace(.UA.Patch) Then
                            sb.Append($".{ .UA.Patch}")
                        End If
                        sb.Append(";")
                    End If
                End If


                If .OS.Family?.Equals("Other") <> True Then
                    sb.Append($"OSName={ .OS.Family.Replace(";", "+")};")
                    If Not String.IsNullOrWhiteSpace(.OS.Major) Then
                        sb.Append($"OSVersion={ .OS.Major}")
                        If Not String.IsNullOrWhiteSpace(.OS.Minor) Then
                            sb.Append($".{ .OS.Minor}")
                        End If
                        If Not String.IsNullOrWhiteSpace(.OS.Patch) Then
                            sb.Append($".{ .OS.Patch}")
                        End If
                        sb.Append(";")
                    End If
                End If

                ' Device brand and model are written only when a device family is present.
                If Not String.IsNullOrWhiteSpace(.Device.Family) Then
                    sb.Append($"Device={ .Device.Family.Replace(";", "+")};")
                    If Not String.IsNullOrWhiteSpace(.Device.Brand) Then
                        sb.Append($"DeviceBrand={ .Device.Brand.Replace(";", "+")};")
                    End If
                    If Not String.IsNullOrWhiteSpace(.Device.Model) Then
                        sb.Append($"DeviceModel={ .Device.Model.Replace(";", "+")};")
                    End If
                End If
                ' Always appended, so any parsed result is a non-empty string that ends with the
                ' IsBot entry.
                sb.Append($"IsBot={ .Device.IsSpider};")

            End With

            s = sb.ToString
        End If

        'Limit the cache size
        If m_uaCache.Count >= 10000 Then m_uaCache.Remove(m_uaCache.Keys.ElementAtOrDefault(DateTime.Now.Ticks Mod m_uaCache.Count))
        ' Once the cache is full, one entry is removed by the same Ticks-based rule as the
        ' detailed cache before this new one is added.
        m_uaCache.Add(ua, s)
        Return s


    End Function


    ''' <summary>
    ''' Yields one string per record across all streams, in stream order, and sets StreamLineNumber,
    ''' StreamRecordIndex and CurrentStreamName just before each Yield.
    ''' </summary>
    Protected Iterator Function GetEntries() As IEnumerable(Of String)
        Dim options As RecordTextReaderOptions
        If Me.EnableAdvancedRecordConfiguration Then
            options = Me.TextRecordConfiguration
        Else
            options = New RecordTextReaderOptions
            ' Without the advanced configuration, every line is read as its own record.
            options.RecordType = RecordTextReaderOptions.RecordTextReaderTypeEnum.SingleLineRecord
        End If
        ' The error budget is shared by all streams. For example, with ErrorsToIgonre = 3 the
        ' first two failing streams are abandoned and the third failure is rethrown; a value of 1
        ' or less rethrows the first failure.
        Dim errorsLeft As Integer = Me.ErrorsToIgonre

        For Each sFile In StreamFactory.GetStreams(Me.From, Me.Recurse)
            Using sFile.Item2
                Try
                    ' Position counters are reset for each stream, so indexes and line numbers
                    ' restart at every file.
                    Me.StreamLineNumber = 0
                    Me.CurrentStreamName = sFile.Item1
                    Me.StreamRecordIndex = 0
                    ' Counts only yielded records, so skipped comments and headers don't move
                    ' StreamRecordIndex.
                    Dim recordIndex As Long = 1
                    Using atr As New AdvancedTextReader(sFile.Item2, Me.TextReaderOptions)
                        Using rtr As New RecordTextReader(atr, options)
                            Dim sLine As String = Nothing
                            Do
                                sLine = rtr.ReadLine
                                If sLine Is Nothing Then
                                    Exit Do
                                End If
                                ' The record that the reader numbers 1 is dropped as a header
                                ' whenever HasHeaderRow is True, even if it holds data.
                                If sLine.StartsWith(Me.CommentIndicator) OrElse (Me.DelimiterOptions.HasHeaderRow AndAlso rtr.CurrentRecordNumber = 1) Then
                                    'Skip comments and the header row
                                    Continue Do
                                End If
                                ' The line number comes from the reader, so it still counts the
                                ' skipped comment and header lines.
                                Me.StreamLineNumber = rtr.CurrentLineNumber
                                Me.StreamRecordIndex = recordIndex
                                If Me.IncludeFullRecord Then
                                    Me.FullRecord = sLine
                                End If
                                recordIndex += 1
                                Yield sLine
                            Loop
                        End Using
                    End Using
                Catch ex As Exception
                    ' A failure abandons the rest of this stream; reading continues with the next
                    ' one while the budget lasts.
                    errorsLeft -= 1
                    If errorsLeft <= 0 Then
                        Throw
                    End If
                End Try
            End Using
        Next
    End Function


End Class
