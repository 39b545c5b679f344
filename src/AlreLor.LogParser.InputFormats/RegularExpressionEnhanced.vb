' Turns text files into Log Parser records by matching regular expressions, exposing three fixed
' columns (file name, line number, record number), one column per configured data field, and
' optional MessageText and FullRecord columns. OpenInput calls InitRegex to compile the patterns
' and build the field list, then opens a MultiFileReader; the host then calls ReadRecord
' repeatedly, GetValue for each column, and finally CloseInput. ReadRecord skips comment lines and
' hands off to ParseLine, which either treats each string from the reader as a whole record (when
' the line pattern is blank) or starts a record at a line the line pattern matches, optionally
' folding in the following non-matching lines. GetFieldsValues converts the captured text into
' typed values by group name, group number or match order. ReadRecord and ParseLine share a
' one-line look-ahead in _currLine, and OpenInput rebuilds the field list and resets the
' invalid-record counter.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports AlreLor.InputOutput
Imports AlreLor.LogParser.InputFormats.Helpers
Imports AlreLor.TextUtils

''' <summary>
'''     Reads fields from a text file by extracting them using regular expressions.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Public Class RegularExpressionEnhanced
    Implements ILogParserInputContext

    ''' <summary>
    ''' Derived from the line pattern on every read, so a whitespace-only pattern counts as blank.
    ''' It switches ParseLine to the whole-record branch and is also passed to MultiFileReader when
    ''' the input is opened.
    ''' </summary>
    Private ReadOnly Property EntireFileIsOneRecord As Boolean
        Get
            Return String.IsNullOrWhiteSpace(LineRegularExpression)
        End Get
    End Property

    ''' <summary>
    ''' Chooses how GetFieldsValues maps a MatchCollection onto the data fields. Members start at 1,
    ''' and any other value makes GetFieldsValues throw NotImplementedException.
    ''' </summary>
    Public Enum FieldDetection
        GroupOrder = 1
        NamedGroups = 2
        MatchesOrder = 3
    End Enum

    ''' <summary>
    ''' Column layout: 0 Filename, 1 RowNumber, 2 RecordNumber, then the data fields in DataFields
    ''' order, then MessageText if IncludeMessage, then FullRecord if IncludeFullRecord. For
    ''' example, two data fields with both options give 7 columns, with MessageText at 5 and
    ''' FullRecord at 6.
    ''' </summary>
    Private _fields As List(Of Field)
    Private _lineRegex As Regex = Nothing
    Private _regExFullRecord As Regex = Nothing
    Private _reader As MultiFileReader
    ''' <summary>
    ''' Holds the next unconsumed line. ParseLine leaves the line after a record here, so the next
    ''' ReadRecord starts from it. Nothing means a line must be read, and Nothing after reading
    ''' means end of input.
    ''' </summary>
    Private _currLine As String = Nothing
    Private _CurrentRecordNumber As Integer = 0
    Private m_CultureInfo As Globalization.CultureInfo
    ''' <summary>
    ''' A single budget shared by lines that match no pattern and by field values that fail to
    ''' convert. It is compared against InvalidRecordsToAllow and reset in OpenInput.
    ''' </summary>
    Private m_numInvalidRecords As Integer = 0
    Private _replaceInvalidFieldsWithNull As Boolean = False
    ''' <summary>
    ''' Stays -1 until InitRegex adds the column. Since -1 never equals a field index, the skip test
    ''' in GetFieldsValues has no effect for an absent column.
    ''' </summary>
    Private _messageFieldLocation As Integer = -1
    Private _fullRecordFieldLocation As Integer = -1

    <DisplayName("Line Regular Expression Pattern")>
    <Description("Use this regular expression to get the records that match the text line and parse the fields. If you leave this empty, entire file content is a record and fields are extracted using FullRecordRegExParser (useful for extracting fields from large amount of text based files,for instance Bad.Email.log files)")>
    <Category("1. Regular Expression parsing configuration")>
    <Editor("AlreLor.WinForms.RegExBuilder.PropertyGridEditor_RegularExpressionStringBuilder, AlreLor.RegExBuilder", GetType(System.Drawing.Design.UITypeEditor))>
    Public Property LineRegularExpression As String
        Get
            ' Reads and writes the pattern inside LineRegExConfiguration, so this property and the
            ' advanced configuration edit the same value.
            Return LineRegExConfiguration.RegExPattern
        End Get
        Set(value As String)
            LineRegExConfiguration.RegExPattern = value
        End Set
    End Property

    <Description("A record can span trough multiple lines if the RegEx does not match the text (like in lo4net/log4j and similar logs).")>
    <Category("1. Regular Expression parsing configuration")>
    Public Property MultilineRecord As Boolean = False

    <Description("Use this regular expression to parse fields from a full record (instead of just the first line if this is empty string)")>
    <Category("1. Regular Expression parsing configuration")>
    <Editor("AlreLor.WinForms.RegExBuilder.PropertyGridEditor_RegularExpressionStringBuilder, AlreLor.RegExBuilder", GetType(System.Drawing.Design.UITypeEditor))>
    Public Property FullRecordRegExParser As String
        Get
            Return FullRecordRegExConfiguration.RegExPattern
        End Get
        Set(value As String)
            FullRecordRegExConfiguration.RegExPattern = value
        End Set
    End Property

    <Description("GroupOrder: get Data Fields values in match groups by the same order (no group name is needed);NamedGroups: get values in matched regex groups with the same name (group name is needed);MatchesOrder: get values from matches (no regex groups are required);")>
    <Category("1. Regular Expression parsing configuration")>
    <ComponentModel.DefaultValue(FieldDetection.NamedGroups)>
    Public Property RegexFieldsMode As FieldDetection = FieldDetection.NamedGroups

    <Description("Ignore lines that starts with this string")>
    <Category("1. Regular Expression parsing configuration")>
    Public Property Comment As String
        Get
            ' Stored in TextReaderOptions, so the reader options and ReadRecord's comment check
            ' use the same prefix.
            Return TextReaderOptions.StartOfLineComment
        End Get
        Set(value As String)
            TextReaderOptions.StartOfLineComment = value
        End Set
    End Property

    <Category("3. File options")>
    <ComponentModel.DefaultValue(0)>
    Public Property TextLinesToSkip As Integer
        Get
            Return TextReaderOptions.SkipFirstLines
        End Get
        Set(value As Integer)
            TextReaderOptions.SkipFirstLines = value
        End Set
    End Property

    <Description("Code page of the log files. Default is UTF-8 (65001).")>
    <Category("3. File options")>
    <ComponentModel.DefaultValue(65001)>
    Public Property CodePage As Integer
        Get
            Return TextReaderOptions.CodePage
        End Get
        Set(value As Integer)
            TextReaderOptions.CodePage = value
        End Set
    End Property

    <Description("Recursion level (max subdirectory recursion level). 0 disables subdirectory recursion; -1 enables unlimited recursion.")>
    <Category("3. File options")>
    <ComponentModel.DefaultValue(0)>
    Public Property Recurse As Integer = 0

    <Description("Adds text field to the output with the full text of the record.")>
    <Category("2. Record fields")>
    Public Property IncludeFullRecord As Boolean = False

    <DisplayName("DataFields")>
    <Category("2. Record fields")>
    Public Property DataFields As List(Of DataFieldConfiguration)

    <Description("Adds Message text field to the output with the last field value and the rest of multi line message.")>
    <Category("2. Record fields")>
    Public Property IncludeMessage As Boolean = False

    <Description("Ignore errors (set error fields to NULL). Set to TRUE when debugging RegEx configuration.")>
    <Category("4. Error handling")>
    Public Property IgnoreErrors As Boolean = False

    <Description("Allow some errors in the file. -1 to ignore all.")>
    <ComponentModel.DefaultValue(0)>
    <Category("4. Error handling")>
    Public Property InvalidRecordsToAllow As Integer = 0

    <Category("5. Advanced configuration")>
    <Description("Advanced text reader configuration. In most cases you won't need this, but can be useful for complex log files.")>
    <TypeConverter("AlreLor.WinForms.PropertyGrid.PropertyHelper_CommandLineParamsTypeExpander, AlreLor.WinForms")>
    <DisplayName("Text Reader")>
    Public Property TextReaderOptions As New AdvancedTextReaderOptions

    <DisplayName("Line RegEx Advanced Configuration")>
    <Description("Advanced configuration for text line regex. Use this regular expression to get the records that match the text line and parse the fields. If you leave this empty, entire file content is a record and fields are extracted using FullRecordRegExParser (useful for extracting fields from large amount of text based files,for instance Bad.Email.log files)")>
    <Category("5. Advanced configuration")>
    Public Property LineRegExConfiguration As New GrokRegExConfiguration With {.RegExPattern = "^(?<TextLine>.*)$"}

    <DisplayName("Full Record RegEx Advanced Configuration")>
    <Description("Advanced configuration for the Full Record regex. Use this regular expression to parse fields from a full record (instead of just the first line if this is empty string)")>
    <Category("5. Advanced configuration")>
    Public Property FullRecordRegExConfiguration As New GrokRegExConfiguration With {.RegExPattern = ""}

    <Description("Converts the string representation of a numbers and date and time by using culture-specific format information (ex. en-US). If empty, current UI culture is used.")>
    <ComponentModel.DefaultValue("")>
    <Category("5. Advanced configuration")>
    Public Property Culture As String = ""

    Public Sub New()
        ' With the defaults (NamedGroups mode and one String field named TextLine), each input
        ' line becomes one record whose only data column is the line text.
        Me.LineRegularExpression = "^(?<TextLine>.*)$"
        Me.DataFields = New List(Of DataFieldConfiguration)
        Me.DataFields.Add(New DataFieldConfiguration With {.type = configFieldsFieldType.String, .name = "TextLine"})
    End Sub

    Public Sub OpenInput(from As String) Implements ILogParserInputContext.OpenInput
        Try
            ' Must run before anything else here, because it builds _fields. A
            ' DuplicateNameException or a pattern error it raises is wrapped by the outer Catch.
            InitRegex()
            Me.m_numInvalidRecords = 0
            Me._CurrentRecordNumber = 0
            ' CurrentCulture is the fallback. An unknown Culture name is swallowed by the inner
            ' Catch, leaving that fallback in place.
            Me.m_CultureInfo = Globalization.CultureInfo.CurrentCulture
            If Not String.IsNullOrWhiteSpace(Me.Culture) Then
                Try
                    Me.m_CultureInfo = Globalization.CultureInfo.GetCultureInfo(Me.Culture)
                Catch ex As Exception

                End Try
            End If


            If Me._fields Is Nothing Then
                Throw New Exception("Data fields list is empty.")
            End If
            ' Recursion depth comes from the backing field of Recurse, and the reader also gets
            ' the whole-record flag.
            Me._reader = New MultiFileReader(from, _Recurse, Me.TextReaderOptions, Me.EntireFileIsOneRecord)
        Catch ex As Exception
            Throw New LogparserCustomPluginException(ex)
        End Try
    End Sub

    Public Function GetFieldCount() As Integer Implements ILogParserInputContext.GetFieldCount
        ' The count includes the fixed and optional columns. For example, one data field with no
        ' options gives 4.
        Return Me._fields.Count
    End Function

    Public Function GetFieldName(index As Integer) As String Implements ILogParserInputContext.GetFieldName
        Return Me._fields(index).Name
    End Function

    Public Function GetFieldType(index As Integer) As Integer Implements ILogParserInputContext.GetFieldType
        Return Me._fields(index).TypeNumber
    End Function

    Public Function ReadRecord() As Boolean Implements ILogParserInputContext.ReadRecord
        Try
            Dim loopagain As Boolean
            Do
                loopagain = False
                ' A line left over from the previous ParseLine is used first, and the reader is
                ' asked only when no look-ahead is pending.
                If Me._currLine Is Nothing Then
                    Me._currLine = _reader.GetNextLine()
                End If
                If Me._currLine Is Nothing Then
                    ReadRecord = False
                    Exit Function
                End If
                ' In VB, a Nothing Comment compares equal to "", so an unset prefix disables
                ' skipping. Only the line that starts a record is tested here; lines fetched
                ' inside ParseLine are not.
                If Comment <> "" AndAlso Me._currLine.StartsWith(Comment) = True Then
                    Me._currLine = Nothing
                    loopagain = True
                End If
            Loop While loopagain

            ReadRecord = ParseLine()
        Catch ex As Exception
            ' When IgnoreErrors is set, any failure is swallowed and True is still returned. The
            ' caller then gets a record holding whatever values were assigned before the failure.
            If Not Me.IgnoreErrors Then
                Throw New LogparserCustomPluginException($"Error reading record {Me._CurrentRecordNumber}: {ex.Message}. Line: {Me._currLine}", ex)
            End If
            ReadRecord = True
        End Try
    End Function

    Private Function ParseLine() As Boolean
        ' Clearing every column first keeps values from the previous record from leaking. Any
        ' field no pattern assigns reads as Nothing.
        For i As Integer = 0 To Me._fields.Count - 1
            Me._fields(i).Value = Nothing
        Next

        Dim fullRecordStringBuilder As StringBuilder = Nothing
        ' Whole-record mode: RowNumber is always 0, data fields come only from the full-record
        ' pattern, and _currLine is cleared so the next ReadRecord fetches the next record.
        If EntireFileIsOneRecord Then
            Me._CurrentRecordNumber += 1
            Me._fields(0).Value = Me._reader.CurrentFilename
            Me._fields(1).Value = 0
            Me._fields(2).Value = Me._CurrentRecordNumber
            If Me.IncludeFullRecord = True Or Me._regExFullRecord IsNot Nothing Then
                fullRecordStringBuilder = New StringBuilder(Me._currLine)
            End If
            If Me._regExFullRecord IsNot Nothing Then
                GetFieldsValues(Me._regExFullRecord.Matches(Me._currLine))
            End If
            Me._currLine = Nothing
        Else
            Dim match As MatchCollection
            ' Skips forward to the first line the line pattern matches and returns False if the
            ' input ends first. For example, with InvalidRecordsToAllow = 2, the third miss raises
            ' the counter to 3, which is greater than 2, so it throws.
            Do
                If Me._currLine Is Nothing Then Return False
                match = Me._lineRegex.Matches(Me._currLine)
                If match.Count = 0 Then
                    ' Short-circuiting means the counter is not incremented at all when
                    ' IgnoreErrors is True or InvalidRecordsToAllow is -1.
                    If Me.IgnoreErrors = False AndAlso Me.InvalidRecordsToAllow <> -1 AndAlso Threading.Interlocked.Increment(Me.m_numInvalidRecords) > Me.InvalidRecordsToAllow Then
                        Throw New InvalidDataException($"At least {Me.m_numInvalidRecords} lines did Not match regex.{vbLf}{"Regex:  "}{Me._lineRegex}{vbLf}{"File: "}{Me._reader.CurrentFilename}{vbTab}{"Line #:"}{Me._reader.CurrentLineNum}{vbLf}{"Line: '"}{Me._currLine}{"'"}")
                    End If
                    Me._currLine = Me._reader.GetNextLine
                End If
            Loop While False OrElse match.Count <= 0
            ' Without a full-record pattern, the line pattern's match fills the data fields. In
            ' single-line mode the full-record pattern is applied to the same line. In multiline
            ' mode it waits until the continuation lines are gathered, so the line pattern's
            ' groups are not used for fields at all.
            If Me._regExFullRecord Is Nothing Then
                GetFieldsValues(match)
            ElseIf Not Me.MultilineRecord Then
                GetFieldsValues(Me._regExFullRecord.Matches(Me._currLine))
            End If
            Me._CurrentRecordNumber += 1
            ' The file name and CurrentLineNum are read before the reader moves on, so they are
            ' those of the record's first line.
            Me._fields(0).Value = Me._reader.CurrentFilename
            Me._fields(1).Value = Me._reader.CurrentLineNum
            Me._fields(2).Value = Me._CurrentRecordNumber
            Dim message As StringBuilder = Nothing
            ' The record text starts with the matching first line, and continuation lines are
            ' appended to it below.
            If Me.IncludeFullRecord = True Or Me._regExFullRecord IsNot Nothing Then
                fullRecordStringBuilder = New StringBuilder(Me._currLine)
            End If

            ' Single-line mode: the next line is read ahead now and becomes _currLine for the next
            ' ReadRecord.
            If Me.MultilineRecord = False Then
                Me._currLine = Me._reader.GetNextLine()
            Else
                ' Multiline mode: every following line that the line pattern does not match
                ' belongs to this record. The first line that does match, or end of input, stops
                ' the loop and stays in _currLine as the start of the next record.
                Me._currLine = Me._reader.GetNextLine()
                If Me.IncludeMessage Then
                    message = New StringBuilder
                End If
                'If For any reason the regex didn't match, read next line until we find a line that matches regex (the first line might not match the regex)

                While Me._currLine IsNot Nothing AndAlso ' We didn't reach end of file
                    Not Me._lineRegex.IsMatch(Me._currLine)
                    If Me.IncludeFullRecord = True Or Me._regExFullRecord IsNot Nothing Then
                        fullRecordStringBuilder.Append(vbCrLf)
                        fullRecordStringBuilder.Append(Me._currLine)
                    End If
                    If Me.IncludeMessage Then
                        message.Append(vbCrLf)
                        message.Append(Me._currLine)
                    End If

                    Me._currLine = Me._reader.GetNextLine()
                End While

                ' The full-record pattern sees the first line and all continuation lines joined
                ' with CRLF, so it can capture across lines.
                If Me._regExFullRecord IsNot Nothing Then
                    GetFieldsValues(Me._regExFullRecord.Matches(fullRecordStringBuilder.ToString()))
                End If

                If Me.IncludeMessage Then
                    ' The message is the column just before MessageText (the last data field, or
                    ' RecordNumber when DataFields is empty) plus each continuation line prefixed
                    ' with CRLF. For example, "Started" with continuations "a" and "b" becomes
                    ' "Started" CRLF "a" CRLF "b".
                    Me._fields(Me._messageFieldLocation).Value = If(Me._fields(Me._messageFieldLocation - 1).Value Is Nothing, "", Me._fields(Me._messageFieldLocation - 1).Value) & message.ToString()
                End If
            End If
        End If
        ' In whole-record mode the builder exists whenever IncludeFullRecord is set, and in line
        ' mode it is always created before this point.
        If Me.IncludeFullRecord Then
            Me._fields(Me._fullRecordFieldLocation).Value = fullRecordStringBuilder.ToString()
        End If

        Return True
    End Function

    Private Sub GetFieldsValues(m As MatchCollection)
        ' An empty collection leaves every data field as Nothing, which ParseLine already set.
        If m.Count = 0 Then Return

        ' The group modes start at 1, so element 0 (group 0, the whole match) is never
        ' assigned to a field; MatchesOrder starts at the first match.
        Dim elementIndex As Integer = If(Me.RegexFieldsMode = FieldDetection.MatchesOrder, 0, 1)
        ' Data fields start after the three fixed columns.
        Dim fieldIndex As Integer = 3
        Dim elementCount As Integer = 0

        Select Case Me.RegexFieldsMode
            Case FieldDetection.NamedGroups
                ' Group 0 counts too, so a pattern with two named groups gives a count of 3.
                ' Indexes 1 and 2 then fill at most two fields (3 and 4), and a third data field
                ' stays Nothing.
                elementCount = m.Item(0).Groups.Count
            Case FieldDetection.GroupOrder
                elementCount = m.Item(0).Groups.Count
            Case FieldDetection.MatchesOrder
                elementCount = m.Count
            Case Else
                Throw New NotImplementedException()
        End Select


        While elementIndex < elementCount AndAlso fieldIndex < Me._fields.Count
            ' MessageText and FullRecord are filled by ParseLine, so they are skipped without
            ' using up a regex element.
            If fieldIndex = Me._fullRecordFieldLocation OrElse fieldIndex = Me._messageFieldLocation Then
                fieldIndex += 1
                Continue While
            End If

            Dim value As Object = Nothing
            Dim valueText As String = Nothing
            Try
                Select Case Me.RegexFieldsMode
                    Case FieldDetection.NamedGroups
                        ' Only the first match is read. In .NET, a name with no matching group
                        ' yields an empty Value, so a numeric field then fails to parse and counts
                        ' as invalid.
                        valueText = m.Item(0).Groups.Item(Me._fields(fieldIndex).Name).Value
                    Case FieldDetection.GroupOrder
                        ' Follows .NET group numbering, where unnamed groups are numbered before
                        ' named ones.
                        valueText = m.Item(0).Groups.Item(elementIndex).Value
                    Case FieldDetection.MatchesOrder
                        ' Each whole match supplies one field, in order.
                        valueText = m.Item(elementIndex).Value
                    Case Else
                        Throw New NotImplementedException()
                End Select

                Select Case Me._fields(fieldIndex).Type
                    Case FieldType.Integer
                        ' Parsing uses the culture chosen in OpenInput, so the decimal and group
                        ' separators follow it.
                        value = Integer.Parse(valueText, Me.m_CultureInfo)
                    Case FieldType.Real
                        value = Double.Parse(valueText, Me.m_CultureInfo)
                    Case FieldType.String
                        value = valueText
                    Case FieldType.Timestamp
                        If Not String.IsNullOrEmpty(Me._fields(fieldIndex).Format) Then
                            ' With a Format, the text must match it exactly, and a mismatch throws
                            ' and is counted as invalid.
                            value = Date.ParseExact(valueText, Me._fields(fieldIndex).Format, Me.m_CultureInfo)
                        Else
                            ' TryParse never throws, so an unparsable date without a Format is
                            ' not counted as invalid. On failure the field stays Nothing.
                            Dim timestamp As DateTime
                            If DateTime.TryParse(valueText, Me.m_CultureInfo, Globalization.DateTimeStyles.None, timestamp) Then value = timestamp
                        End If
                End Select
            Catch ex As Exception
                ' A conversion failure uses the same budget as unmatched lines. When the budget is
                ' not exceeded, the loop continues and this field is stored as Nothing.
                If Me.IgnoreErrors = False AndAlso Me.InvalidRecordsToAllow <> -1 AndAlso Threading.Interlocked.Increment(Me.m_numInvalidRecords) > Me.InvalidRecordsToAllow Then
                    Throw New InvalidDataException($"Error: Invalid field replaced with NULL.{vbTab}{"Filename: "}{Me._fields(0).Value}{vbTab}{"RowNumber: "}{Me._fields(1).Value}{vbTab}{"Name: "}{Me._fields(fieldIndex).Name}{vbTab}{"Type: "}{Me._fields(fieldIndex).TypeName}{vbTab}{"Value: '"}{valueText}{"'"}")
                End If
            End Try

            ' value is still Nothing if the conversion threw or the timestamp did not parse.
            Me._fields(fieldIndex).Value = value

            ' Element and field advance together. In NamedGroups mode, elementIndex only limits
            ' how many fields are filled.
            elementIndex += 1
            fieldIndex += 1
        End While
    End Sub

    Private Sub InitRegex()
        ' The patterns are rebuilt on every OpenInput, so configuration changes take effect at the
        ' next open.
        Me._lineRegex = Me.LineRegExConfiguration.MakeRegex(True)

        ' In VB, a Nothing pattern also equals "", so an unset FullRecordRegExParser disables the
        ' full-record pass.
        If Me.FullRecordRegExParser <> "" Then
            Me._regExFullRecord = Me.FullRecordRegExConfiguration.MakeRegex(True)
        Else
            Me._regExFullRecord = Nothing
        End If

        ' Grouping uses the default string comparer, which is case-sensitive, so "Level" and
        ' "level" are not reported as duplicates.
        Dim duplicateFields = DataFields.GroupBy(Function(x) x.name, Function(x) x, Function(name, fieldsGroup) New With {name, .Group = fieldsGroup}).Where(
                Function(e)
                    Return e.Group.Count > 1
                End Function).Select(Function(e)
                                         Return e.name
                                     End Function)

        If duplicateFields.Count > 0 Then
            Throw New DuplicateNameException($"There are {duplicateFields.Count} duplicate Field names: {String.Join(", ", duplicateFields)}. Please change the name of the fields in the Input Format Properties.")
        End If

        ' The order of the Add calls fixes the indexes that ParseLine and GetFieldsValues rely on.
        ' The capacity is only an initial size.
        Me._fields = New List(Of Field)(Me.DataFields.Count + 2)
        Dim filenamefield As New Field("Filename", FieldType.String, Nothing)
        filenamefield.Value = "This Field object is a placeholder and should not be accessed by the code [See GetValue()]."

        Me._fields.Add(filenamefield)
        Dim rownumberfield As New Field("RowNumber", FieldType.Integer, Nothing)
        filenamefield.Value = "This Field object is a placeholder and should not be accessed by the code [See GetValue()]."

        Me._fields.Add(rownumberfield)
        Dim recordNumberField As New Field("RecordNumber", FieldType.Integer, Nothing)
        filenamefield.Value = "This Field object is a placeholder and should not be accessed by the code [See GetValue()]."

        Me._fields.Add(recordNumberField)

        For Each field In Me.DataFields
            Me._fields.Add(New Field(field.name.ToString(), field.type, field.format))
        Next

        ' MessageText is added directly after the data fields, which is what lets ParseLine read
        ' the previous column as the message start.
        If Me.IncludeMessage Then
            Dim messageField As New Field("MessageText", FieldType.String, Nothing)
            messageField.Value = ""
            Me._fields.Add(messageField)
            Me._messageFieldLocation = Me._fields.Count - 1
        End If

        ' FullRecord always comes last, after MessageText when both are enabled.
        If Me.IncludeFullRecord Then
            Dim fullRecordfield As New Field("FullRecord", FieldType.String, Nothing)
            fullRecordfield.Value = ""
            Me._fields.Add(fullRecordfield)
            Me._fullRecordFieldLocation = Me._fields.Count - 1
        End If
    End Sub

    Public Function GetValue(index As Integer) As Object Implements ILogParserInputContext.GetValue
        Try
            Select Case index
                ' Filename is stored in _fields(0) when the record is parsed, before the reader
                ' reads ahead into the next file.
                Case 0 'Filename
                    ' Column 0 is returned from the stored value like every other column.
                    Return Me._fields(0).Value
                Case Else
                    Return Me._fields(index).Value
            End Select
        Catch ex As Exception
            ' On failure, IgnoreErrors returns Nothing. Otherwise the error is logged and a
            ' type-specific sentinel is returned (MinValue, NaN, or the exception text for
            ' strings), so one bad read does not abort the query.
            If Me.IgnoreErrors = True Then Return Nothing
            CommonServiceProviders.Logger.Debug($"Error in get value for field with index {index}: {ex.Message}", Nothing)
            Select Case Me.GetFieldType(index)
                Case FieldType.Timestamp
                    Return DateTime.MinValue
                Case FieldType.Real
                    Return Double.NaN
                Case FieldType.Integer
                    Return Integer.MinValue
                Case Else
                    Return ex.Message
            End Select
        End Try
    End Function

    Public Sub CloseInput(abort As Boolean) Implements ILogParserInputContext.CloseInput
        Try
            ' A failure while closing is wrapped with the last record number and the pending line
            ' for context.
            Me._reader.Close()
        Catch ex As Exception
            Throw New LogparserCustomPluginException($"Error reading record {Me._CurrentRecordNumber}: {ex.Message}. Line: {Me._currLine}", ex)
        End Try
    End Sub

    Public Function GetInputTypeCode() As String Implements ILogParserInputContext.GetInputTypeCode
        Throw New NotImplementedException()
    End Function
End Class
