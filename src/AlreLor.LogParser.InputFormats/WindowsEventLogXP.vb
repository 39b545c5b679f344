' Reads Windows event log entries, locally or from listed computers, and exposes each one as an
' EventRecordXP object whose properties become the record's fields. OpenInputImplementation splits
' From into log names or file paths and sets Items to a lazy enumerator over GetEntries.
' GetEntries walks every computer, then every log or matched file, then every entry, optionally
' newest first. It wraps each entry in a new EventRecordXP, which reads this context's settings to
' decide whether messages, strings and data are loaded. IgnoreErrors decides whether failures at
' each of those three levels are rethrown or skipped.
Imports AlreLor.InputOutput
Imports System.Diagnostics
Imports System.ComponentModel
Imports AlreLor.InputOutput.ValueExtractors
Imports AlreLor.Utilities

Public Class WindowsEventLogXP
    Inherits EnumerableInputContext

    Public Overrides Function GetInputTypeCode() As String
        Return "EVTXP"
    End Function

    <Description("Comma separated list of network computers (user access permission required). Empty string for local PC.")>
    <DefaultValue("")>
    Public Property Computers As String = ""

    <Description("If true, read records in reverse order (latest events first).")>
    <DefaultValue(True)>
    Public Property ReverseDirection As Boolean = True

    <DefaultValue("|")>
    Public Property StringsSeparator As String = "|"

    <Description("If true, ignores some errors while reading the event records. Otherwise throws exception and stop reading data.")>
    <DefaultValue(False)>
    Public Property IgnoreErrors As Boolean = False

    <Description("If true, Strings field is extracted from event record. Warning: will affect performance when used on a huge data set.")>
    <DefaultValue(True)>
    <Category("1. Performance")>
    Public Property IncludeStrings As Boolean = True

    <Description("If set to Always, a message is always included in the record but it reduces overall reading performance since the message is loaded from external resource. Removing messages from the record can increase performance (especially when reading from remote PC).")>
    <DefaultValue(IncludeMessageEnum.Always)>
    <Category("1. Performance")>
    Public Property IncludeMessage As IncludeMessageEnum = IncludeMessageEnum.Always

    <Description("Remove spaces from message for better readability.")>
    <DefaultValue(False)>
    Public Property FormatMsg As Boolean = False

    ''' <summary>
    ''' Message reads this to decide for each entry whether to load its text; values start at 1.
    ''' </summary>
    Public Enum IncludeMessageEnum
        Always = 1
        OnlyOnErrors = 2
        OnlyOnErrorsAndWarnings = 3
        Never = 4
    End Enum

    <Description("Maximum number of subdirectory recursion level for file streams (if events are loaded from a file ex. 'c:\logs\*.evtx'). 0 disables subdirectory recursion; -1 enables unlimited recursion."), DefaultValue(0), Category("3. Stream reader configuration")>
    Public Property Recurse As Integer = 0

    ''' <summary>
    ''' Filled by OpenInputImplementation and read by GetEntries, so enumeration depends on
    ''' OpenInputImplementation having run first.
    ''' </summary>
    Private _fromEntities As String() = Nothing
    ''' <summary>
    ''' Splits on ',' or ';' with surrounding spaces; the negative lookahead keeps some separators
    ''' that fall inside double-quoted text from splitting.
    ''' </summary>
    Private Shared _fromSeparatorRegex As New Text.RegularExpressions.Regex("\s*[;,]\s*(?!(?<=(?:^|[;,])\s*""""(?:[^""""]|""""""""|\\"""")*[;,]\s*)(?:[^""""]|""""""""|\\"""")*""""\s*(?:[;,]|$))", Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>
    ''' Holds one EventLogEntry, its owning EventLog and the reader context; properties read the
    ''' entry on demand, so SetEventRecord must be called before any property is used.
    ''' </summary>
    Public Class EventRecordXP
        Private m_EventInstance As EventLogEntry
        Private m_reader As WindowsEventLogXP
        Private m_EventLogInstance As EventLog
        ''' <summary>
        ''' Lazy, so the whitespace regex is built only when FormatMsg needs it, once per record
        ''' object.
        ''' </summary>
        Private m_regexFormatMessage As New Lazy(Of Text.RegularExpressions.Regex)(Function() New Text.RegularExpressions.Regex("\s+", Text.RegularExpressions.RegexOptions.Compiled))

        Public Sub New(ByRef reader As WindowsEventLogXP, ByRef eventLogInstance As EventLog)
            Me.m_reader = reader
            Me.m_EventLogInstance = eventLogInstance
        End Sub

        Public Sub SetEventRecord(evtRecord As EventLogEntry)
            Me.m_EventInstance = evtRecord
        End Sub

        Public Function GetEventRecord() As EventLogEntry
            Return Me.m_EventInstance
        End Function

        Public ReadOnly Property TimeGenerated As Date
            Get
                Return CType(Me.m_EventInstance.TimeGenerated, DateTime)
            End Get
        End Property

        Public ReadOnly Property TimeWritten As Date
            Get
                Return CType(Me.m_EventInstance.TimeWritten, DateTime)
            End Get
        End Property

        Public ReadOnly Property EventTypeName As String
            Get
                Return CStr(Me.m_EventInstance.EntryType.ToString())
            End Get
        End Property

        Public ReadOnly Property EventType As Byte
            Get
                Return CByte(Me.m_EventInstance.EntryType)
            End Get
        End Property

        Public ReadOnly Property EventID As Int64
            Get
                Return Me.m_EventInstance.InstanceId
            End Get
        End Property

        Public ReadOnly Property Source As String
            Get
                Return CType(Me.m_EventInstance.Source, String)
            End Get
        End Property

        Public ReadOnly Property Category As String
            Get
                Return CType(Me.m_EventInstance.Category, String)
            End Get
        End Property

        Public ReadOnly Property Message As String
            Get
                Dim rslt As String = Nothing
                ' The message is loaded under Always, for Error entries under OnlyOnErrors, and
                ' for Error or Warning entries under OnlyOnErrorsAndWarnings; an Information entry
                ' under OnlyOnErrors, or any entry under Never, returns Nothing.
                If Me.m_reader.IncludeMessage = IncludeMessageEnum.Always OrElse
                   (Me.EventType = CType(EventLogEntryType.Error, Integer) AndAlso Me.m_reader.IncludeMessage = IncludeMessageEnum.OnlyOnErrors) OrElse
                   ((Me.EventType = CType(EventLogEntryType.Error, Integer) Or
                    Me.EventType = CType(EventLogEntryType.Warning, Integer)) AndAlso
                    Me.m_reader.IncludeMessage = IncludeMessageEnum.OnlyOnErrorsAndWarnings) Then

                    ' Loading the message can fail; the error text then becomes the field value
                    ' instead of stopping the read.
                    Try
                        rslt = Me.m_EventInstance.Message
                    Catch ex As Exception
                        rslt = String.Format("SYRALOR Reading Error: {0}", ex.Message)
                    End Try

                    If rslt IsNot Nothing AndAlso Me.m_reader.FormatMsg Then
                        ' Every whitespace run, line breaks included, becomes one space: "a" +
                        ' CRLF + "  b" gives "a b".
                        rslt = Me.m_regexFormatMessage.Value.Replace(rslt, " ")
                    End If
                End If
                Return rslt
            End Get
        End Property

        Public ReadOnly Property UserAccountName As String
            Get
                Return Me.m_EventInstance.UserName
            End Get
        End Property

        Public ReadOnly Property MachineName As String
            Get
                Return Me.m_EventInstance.MachineName
            End Get
        End Property

        Public ReadOnly Property Log As String
            Get
                Return Me.m_EventLogInstance.Log
            End Get
        End Property

        Public ReadOnly Property LogDisplayName As String
            Get
                Return Me.m_EventLogInstance.LogDisplayName
            End Get
        End Property

        Public ReadOnly Property EntryType As Byte
            Get
                Return CByte(Me.m_EventInstance.EntryType)
            End Get
        End Property

        Public ReadOnly Property CategoryNumber As Int16
            Get
                Return Me.m_EventInstance.CategoryNumber
            End Get
        End Property

        Public ReadOnly Property EventIndex As Integer
            Get
                Return Me.m_EventInstance.Index
            End Get
        End Property

        Public ReadOnly Property Strings As String
            Get
                If Me.m_reader.IncludeStrings Then
                    ' Replacement strings are joined with StringsSeparator: {"x","y"} with "|"
                    ' gives "x|y".
                    Return String.Join(Me.m_reader.StringsSeparator, Me.m_EventInstance.ReplacementStrings)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property Data As String
            Get
                ' Data shares the IncludeStrings switch; missing or empty data yields Nothing
                ' rather than an empty string.
                If Me.m_reader.IncludeStrings AndAlso Me.m_EventInstance.Data IsNot Nothing AndAlso Me.m_EventInstance.Data.Length > 0 Then
                    Return StringHelpers.ByteArrayToAsciiString(Me.m_EventInstance.Data, False, "."c)
                Else
                    Return Nothing
                End If
            End Get
        End Property
    End Class

    Protected Overrides Sub InitValueExtractor()
        ' The extractor is built from the EventRecordXP type, matching the objects GetEntries
        ' yields.
        Dim eventValuesExtract As New ObjectPropertiesValueExtractor(GetType(EventRecordXP))
        Me.ValueExtractor = eventValuesExtract
    End Sub

    Protected Overrides Sub OpenInputImplementation(from As String)
        Me.RecordIndex = 0

        ' Splitting uses the from parameter, while the check below reads the From property.
        Me._fromEntities = _fromSeparatorRegex.Split(from)

        ' A From of "(all logs)", compared without case and with surrounding quotes removed,
        ' forces IgnoreErrors on, so unreadable logs are skipped instead of ending the read.
        If String.Compare(Me.From?.Trim({""""c, "'"c}), "(all logs)", True) = 0 Then Me.IgnoreErrors = True

        ' Only the enumerator is created here; no computer or log is contacted until Items is
        ' advanced.
        Me.Items = Me.GetEntries().GetEnumerator()
    End Sub

    Protected Overrides Sub CloseInputImplementation(abort As Boolean)
        MyBase.CloseInputImplementation(abort)
    End Sub

    Protected Iterator Function GetEntries() As IEnumerable(Of EventRecordXP)

        ' An empty Computers value splits into one empty name, which selects the local computer
        ' below; "PC1, PC2" gives two trimmed names.
        For Each cname As String In Me.Computers.Split(","c)
            Try
                cname = cname?.Trim()

                Dim logs As New Generic.List(Of String)

                For Each fromEntity In Me._fromEntities
                    fromEntity = fromEntity?.Trim({""""c, "'"c})

                    ' Rooted paths are expanded to matching files through UnglobFilesRecurse with
                    ' the Recurse depth; anything else is used as a log name.
                    If IO.Path.IsPathRooted(fromEntity) Then
                        logs.AddRange(AlreLor.InputOutput.MultiFileTextReaderFactory.UnglobFilesRecurse(fromEntity, Me.Recurse, True))
                    Else
                        logs.Add(fromEntity)
                    End If
                Next

                For Each source In logs
                    Try
                        source = source?.Trim({""""c, "'"c})

                        Dim evtLog As EventLog
                        If String.IsNullOrWhiteSpace(cname) Then
                            evtLog = New EventLog(source)
                        Else
                            evtLog = New EventLog(source, cname)
                        End If
                        ' Using disposes the EventLog once its entries are read or an error leaves
                        ' the block.
                        Using evtLog
                        evtLog.EnableRaisingEvents = False

                        ' The count is taken once, and the loop covers only the entries counted at
                        ' this point.
                        Dim entriesCount As Integer = evtLog.Entries.Count
                        Dim j As Integer = 0
                        Do While j < entriesCount
                            Try
                                ' A new record object is created for each entry, so a consumer can
                                ' keep earlier records while later ones are yielded.
                                Dim evt = New EventRecordXP(Me, evtLog)
                                ' Reverse reading maps j to entriesCount - j - 1: with 3 entries
                                ' the order is 2, 1, 0.
                                If Me.ReverseDirection Then
                                    evt.SetEventRecord(evtLog.Entries(entriesCount - j - 1))
                                Else
                                    evt.SetEventRecord(evtLog.Entries(j))
                                End If

                                Yield evt
                            Catch ex As Exception
                                ' A per-entry error skips to the next index when IgnoreErrors is
                                ' set.
                                If Not Me.IgnoreErrors Then Throw
                            End Try
                            j += 1
                        Loop
                        End Using
                    Catch ex As Exception
                        ' A per-log error, including one raised while opening the log, skips to
                        ' the next log.
                        If Not Me.IgnoreErrors Then Throw
                    End Try
                Next
            Catch ex As Exception
                ' A per-computer error skips to the next computer.
                If Not Me.IgnoreErrors Then Throw
            End Try
        Next
    End Function
End Class
