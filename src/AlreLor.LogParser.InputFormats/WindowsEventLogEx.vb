' Reads Windows event logs either as event records or, when From is "lognames", as one summary row
' per log file, for each computer listed in Computers. InitValueExtractor and
' OpenInputImplementation both test IsLogNames, so the field list matches the type of record that
' is yielded. GetEntries turns each From entry into a list of .evtx files per computer, parses
' them with the evtx library and wraps each visible record in EventRecordEx. GetLogNames lists the
' files in each computer's log folder and counts their records. Errors either stop the read or are
' skipped, depending on IgnoreErrors.
Imports System.ComponentModel
Imports System.IO
Imports AlreLor.InputOutput
Imports AlreLor.InputOutput.ValueExtractors

''' <summary>
''' Reads Windows event logs (.evtx). A log name stands for the file &lt;name&gt;.evtx in the event-log
''' folder ("/" in a name is "%4" in the file name), "(all logs)" for every .evtx file there, and a
''' rooted path or wildcard for the files it matches. The From value "lognames" lists the logs.
''' </summary>
Public Class WindowsEventLogEx
    Inherits EnumerableInputContext

    Public Overrides Function GetInputTypeCode() As String
        Return "EVT"
    End Function

    <Description("Comma separated list of network computers (user access permission required). Empty string for local PC.")>
    <DefaultValue("")>
    Public Property Computers As String = ""

    <Description("Folder of the event log files (<log name>.evtx). Empty for the system event-log folder.")>
    <DefaultValue("")>
    Public Property LogsFolder As String = ""

    <Description("If true, ignores the logs that can't be read. Otherwise throws exception and stop reading data.")>
    <DefaultValue(False)>
    Public Property IgnoreErrors As Boolean = False

    <Description("Maximum number of subdirectory recursion level for file streams (if events are loaded from a file ex. 'c:\logs\*.evtx'). 0 disables subdirectory recursion; -1 enables unlimited recursion."), DefaultValue(0), Category("3. Stream reader configuration")>
    Public Property Recurse As Integer = 0

    ''' <summary>
    ''' Splits the From value at "," or ";" together with the whitespace around them. The negative
    ''' lookahead holds back a separator that lies inside a double-quoted entry, so a quoted path
    ''' that contains a comma stays whole.
    ''' </summary>
    Private Shared _fromSeparatorRegex As New Text.RegularExpressions.Regex("\s*[;,]\s*(?!(?<=(?:^|[;,])\s*""(?:[^""]|""""|\\"")*[;,]\s*)(?:[^""]|""""|\\"")*""\s*(?:[;,]|$))", Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>
    ''' The position in this array is the numeric level, so "Error" gives 2 and "Verbose" gives 5.
    ''' </summary>
    Private Shared ReadOnly Levels As String() = {"LogAlways", "Critical", "Error", "Warning", "Information", "Verbose"}

    ''' <summary>
    ''' Read-only view of one parsed evtx record. Its public properties become the output fields
    ''' through ObjectPropertiesValueExtractor, so adding or renaming a property changes the
    ''' columns.
    ''' </summary>
    Public Class EventRecordEx
        Private m_Record As evtx.EventRecord
        Private m_LogName As String

        Public Sub New(record As evtx.EventRecord, logName As String)
            m_Record = record
            m_LogName = logName
        End Sub

        Public ReadOnly Property TimeCreated As Date
            Get
                ' The offset is converted to UTC, so every TimeCreated value is in UTC whatever
                ' machine wrote the log.
                Return m_Record.TimeCreated.UtcDateTime
            End Get
        End Property

        Public ReadOnly Property EventTypeName As String
            Get
                Return m_Record.Level
            End Get
        End Property

        Public ReadOnly Property EventId As Integer
            Get
                Return m_Record.EventId
            End Get
        End Property

        Public ReadOnly Property RecordId As Long
            Get
                Return m_Record.RecordNumber
            End Get
        End Property

        Public ReadOnly Property Level As Integer
            Get
                Dim i = Array.IndexOf(Levels, m_Record.Level)
                ' A level name found in Levels maps to its index. Anything else goes through Val,
                ' so "4" gives 4 and text that does not start with a number gives 0.
                Return If(i >= 0, i, CInt(Val(m_Record.Level)))
            End Get
        End Property

        Public ReadOnly Property ProviderName As String
            Get
                Return m_Record.Provider
            End Get
        End Property

        Public ReadOnly Property LogName As String
            Get
                ' The record's own channel wins, and the name taken from the file is used only
                ' when the channel is Nothing.
                Return If(m_Record.Channel, m_LogName)
            End Get
        End Property

        Public ReadOnly Property MachineName As String
            Get
                Return m_Record.Computer
            End Get
        End Property

        Public ReadOnly Property UserId As String
            Get
                Return m_Record.UserId
            End Get
        End Property

        Public ReadOnly Property Keywords As String
            Get
                Return m_Record.Keywords
            End Get
        End Property

        Public ReadOnly Property ProcessId As Integer
            Get
                Return m_Record.ProcessId
            End Get
        End Property

        Public ReadOnly Property ThreadId As Integer
            Get
                Return m_Record.ThreadId
            End Get
        End Property

        ''' <summary>
        ''' The message text lives in the provider's resources, not in the file; the event data
        ''' values stand for it.
        ''' </summary>
        Public ReadOnly Property Message As String
            Get
                Dim data = {m_Record.PayloadData1, m_Record.PayloadData2, m_Record.PayloadData3, m_Record.PayloadData4, m_Record.PayloadData5, m_Record.PayloadData6}
                ' Empty and missing payload values are left out, so a record with values only in
                ' the first and third slots gives two lines.
                Return String.Join(Environment.NewLine, data.Where(Function(x) Not String.IsNullOrEmpty(x)))
            End Get
        End Property

        Public ReadOnly Property Xml As String
            Get
                Return m_Record.Xml
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One row per .evtx file in lognames mode. When the file can't be read, RecordCount and
    ''' OldestRecordNumber hold whatever was reached before the failure, and StatusDescription holds
    ''' the error text.
    ''' </summary>
    Public Class LogInfoRecord
        Public Property LogName As String
        Public Property ComputerName As String
        Public Property RecordCount As Long
        Public Property FileSize As Long
        Public Property CreationTime As Date
        Public Property LastAccessTime As Date
        Public Property LastWriteTime As Date
        Public Property OldestRecordNumber As Long
        Public Property IsLogFull As Boolean
        Public Property StatusDescription As String
    End Class

    Private ReadOnly Property IsLogNames As Boolean
        Get
            ' Quotes, apostrophes and spaces around From are ignored and the match is
            ' case-insensitive, so 'LogNames' also selects the listing mode. A From of Nothing
            ' does not match.
            Return String.Compare(Me.From?.Trim({""""c, "'"c, " "c}), "lognames", True) = 0
        End Get
    End Property

    Protected Overrides Sub InitValueExtractor()
        Me.ValueExtractor = New ObjectPropertiesValueExtractor(If(IsLogNames, GetType(LogInfoRecord), GetType(EventRecordEx)))
    End Sub

    Protected Overrides Sub OpenInputImplementation(from As String)
        ' RecordIndex restarts at 0 on every open. Both iterators are lazy, so no folder or file
        ' is touched until the first item is requested from Items.
        Me.RecordIndex = 0
        If IsLogNames Then
            Me.Items = Me.GetLogNames().GetEnumerator()
        Else
            Me.Items = Me.GetEntries().GetEnumerator()
        End If
    End Sub

    ''' <summary>
    ''' The event-log folder of a computer: LogsFolder (or the system one) for the local PC, its
    ''' administrative share for another.
    ''' </summary>
    Private Function GetLogsFolder(computer As String) As String
        Dim folder = If(String.IsNullOrWhiteSpace(LogsFolder), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "System32\winevt\Logs"), LogsFolder)
        If String.IsNullOrWhiteSpace(computer) OrElse computer.Equals("(local)", StringComparison.OrdinalIgnoreCase) Then Return folder
        ' The drive colon becomes the administrative-share dollar sign, so
        ' C:\Windows\System32\winevt\Logs on computer srv becomes
        ' \\srv\C$\Windows\System32\winevt\Logs.
        Return "\\" & computer & "\" & folder.Replace(":", "$")
    End Function

    Private Shared Function LogNameToFile(folder As String, logName As String) As String
        ' For example, "Microsoft-Windows-TaskScheduler/Operational" maps to
        ' "Microsoft-Windows-TaskScheduler%4Operational.evtx", and FileToLogName reverses this
        ' mapping.
        Return Path.Combine(folder, logName.Replace("/", "%4") & ".evtx")
    End Function

    Private Shared Function FileToLogName(fileName As String) As String
        Return Path.GetFileNameWithoutExtension(fileName).Replace("%4", "/")
    End Function

    Private Function GetComputers() As String()
        ' An empty Computers value splits into a single empty name, which GetLogsFolder treats as
        ' the local PC, so the loops over computers still run once.
        Return Me.Computers.Split(","c).Select(Function(x) x.Trim().Trim(""""c)).ToArray()
    End Function

    Private Iterator Function GetLogNames() As IEnumerable(Of LogInfoRecord)
        For Each cname In GetComputers()
            Dim folder = GetLogsFolder(cname)
            If Not Directory.Exists(folder) Then
                ' A missing folder is skipped silently for the empty local name. Any named
                ' computer, including "(local)", throws unless IgnoreErrors is set.
                If Not IgnoreErrors AndAlso cname <> "" Then Throw New DirectoryNotFoundException("Event log folder not found: " & folder)
                Continue For
            End If
            ' Files are sorted case-insensitively so that the listing order does not depend on the
            ' file system.
            For Each file In Directory.GetFiles(folder, "*.evtx").OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase)
                Dim info As New FileInfo(file)
                Dim rec As New LogInfoRecord With {
                    .LogName = FileToLogName(file),
                    .ComputerName = If(cname = "", Environment.MachineName, cname),
                    .FileSize = info.Length,
                    .CreationTime = info.CreationTime,
                    .LastAccessTime = info.LastAccessTime,
                    .LastWriteTime = info.LastWriteTime,
                    .StatusDescription = "Ok"}
                ' A file that can't be opened or parsed still yields its row, with the exception
                ' message as its status.
                Try
                    Using fs As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        ' File header flags at offset 120: bit 2 is set when the log is full.
                        Dim header(123) As Byte
                        If fs.Read(header, 0, header.Length) = header.Length Then rec.IsLogFull = (BitConverter.ToUInt32(header, 120) And 2UI) <> 0
                        ' Reading the header moved the stream forward, and the evtx parser must
                        ' start from the beginning of the file.
                        fs.Position = 0
                        Dim oldest As Long = 0
                        For Each r In New evtx.EventLog(fs).GetEventRecords()
                            ' Hidden records are neither counted nor used for the oldest number.
                            ' An oldest value of 0 marks that no record has been seen yet.
                            If r.HiddenRecord Then Continue For
                            rec.RecordCount += 1
                            If oldest = 0 OrElse r.RecordNumber < oldest Then oldest = r.RecordNumber
                        Next
                        rec.OldestRecordNumber = oldest
                    End Using
                Catch ex As Exception
                    rec.StatusDescription = ex.Message
                End Try
                Yield rec
            Next
        Next
    End Function

    Private Iterator Function GetEntries() As IEnumerable(Of EventRecordEx)
        ' Whitespace and apostrophes around the whole From value are removed before it is split.
        Dim fromEntities = _fromSeparatorRegex.Split(Me.From.Trim().Trim("'"c))
        ' As with EVTXP, "(all logs)" skips the logs that can't be read.
        Dim skipErrors = IgnoreErrors OrElse fromEntities.Any(Function(x) String.Compare(x.Trim().Trim(""""c, "'"c), "(all logs)", True) = 0)
        For Each cname In GetComputers()
            Dim folder = GetLogsFolder(cname)
            Dim files As New List(Of String)
            For Each fromEntity In fromEntities
                fromEntity = fromEntity.Trim().Trim(""""c, "'"c)
                If fromEntity = "" Then Continue For
                If String.Compare(fromEntity, "(all logs)", True) = 0 Then
                    ' A missing folder adds nothing here, so "(all logs)" for an unreachable
                    ' computer yields no records instead of an error.
                    If Directory.Exists(folder) Then files.AddRange(Directory.GetFiles(folder, "*.evtx").OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase))
                ElseIf Path.IsPathRooted(fromEntity) OrElse fromEntity.EndsWith(".evtx", StringComparison.OrdinalIgnoreCase) Then
                    ' Rooted paths and *.evtx patterns do not depend on the computer, so with
                    ' several computers the same files are read once per computer.
                    files.AddRange(MultiFileTextReaderFactory.UnglobFilesRecurse(fromEntity, Me.Recurse, True))
                Else
                    ' Any other entry is a log name resolved in this computer's folder. A file
                    ' that doesn't exist fails when it is opened below.
                    files.Add(LogNameToFile(folder, fromEntity))
                End If
            Next

            For Each file In files
                Dim records As IEnumerator(Of evtx.EventRecord) = Nothing
                Dim fs As FileStream = Nothing
                ' The stream is opened outside the Using below, so a failed open can dispose it
                ' and then either rethrow or, with skipErrors, move on to the next file.
                Try
                    fs = New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    records = New evtx.EventLog(fs).GetEventRecords().GetEnumerator()
                Catch ex As Exception
                    fs?.Dispose()
                    If Not skipErrors Then Throw
                    Continue For
                End Try
                Dim logName = FileToLogName(file)
                ' The Using also runs when the consumer stops enumerating early and disposes the
                ' iterator, so the file is not left open.
                Using fs
                    Do
                        Dim hasNext As Boolean
                        Try
                            ' A read error in the middle of a file ends that file when errors are
                            ' skipped. Records already yielded from it stay in the output.
                            hasNext = records.MoveNext()
                        Catch ex As Exception
                            If Not skipErrors Then Throw
                            hasNext = False
                        End Try
                        If Not hasNext Then Exit Do
                        ' Hidden records are passed over here in the same way GetLogNames leaves
                        ' them out of its count.
                        If records.Current.HiddenRecord Then Continue Do
                        Yield New EventRecordEx(records.Current, logName)
                    Loop
                End Using
            Next
        Next
    End Function
End Class
