' Builds two event log files and reads them back by query through the EVT and EVTXECMD input
' formats, and reads a separate local event log store through EVTXP. Each file-based test calls
' WriteLogs first and gets back a folder. That folder is then passed as the LogsFolder option or
' the MapsDirectory option, or joined into a file path or wildcard. The EVTXP test points the
' EventLog store at a folder through an environment variable and clears the variable afterwards,
' because the variable is process-wide.
Imports TestsShared

Public Class EventLogTests

    ''' <summary>Writes Application.evtx (3 events) and Microsoft-Windows-Test%4Operational.evtx (1 event) into a new folder.</summary>
    Private Shared Function WriteLogs() As String
        ' The folder is taken from where WriteFile put an empty readme.txt, and the logs are
        ' written next to it.
        Dim dir = Path.GetDirectoryName(WriteFile("readme.txt", ""))
        ' Levels 4, 3 and 2 are the standard Information, Warning and Error levels, which the
        ' tests expect back as text in this order; only the first event carries data.
        EvtxWriter.Write(Path.Combine(dir, "Application.evtx"), {
            New EvtxEvent With {.EventId = 100, .Level = 4, .Provider = "AppA", .TimeCreated = New DateTime(2026, 1, 1, 8, 0, 0, DateTimeKind.Utc)}.AddData("Text", "started"),
            New EvtxEvent With {.EventId = 200, .Level = 3, .Provider = "AppA", .TimeCreated = New DateTime(2026, 1, 1, 9, 0, 0, DateTimeKind.Utc)},
            New EvtxEvent With {.EventId = 300, .Level = 2, .Provider = "AppB", .TimeCreated = New DateTime(2026, 1, 1, 10, 0, 0, DateTimeKind.Utc)}})
        ' The %4 in the file name sits where the channel name has its slash, and the event's
        ' Channel is set to the slash form; level 1 is Critical.
        EvtxWriter.Write(Path.Combine(dir, "Microsoft-Windows-Test%4Operational.evtx"), {
            New EvtxEvent With {.EventId = 7, .Level = 1, .Channel = "Microsoft-Windows-Test/Operational"}})
        Return dir
    End Function

    <Fact>
    Public Sub Evt_LogNamesListsTheLogFiles()
        Dim dir = WriteLogs()
        Dim dt = Query("lognames", $"-i:EVT -LogsFolder:""{dir}""", "SELECT LogName, RecordCount, OldestRecordNumber, FileSize, StatusDescription FROM t ORDER BY LogName")
        ' Sorting by LogName makes Application row 0, which the single-row checks below rely on.
        Assert.Equal(New Object() {"Application", "Microsoft-Windows-Test/Operational"}, Column(dt, "LogName"))
        Assert.Equal(New Object() {3L, 1L}, Column(dt, "RecordCount"))
        Assert.Equal(1L, dt.Rows(0)("OldestRecordNumber"))
        Assert.Equal("Ok", dt.Rows(0)("StatusDescription"))
        ' FileSize must equal the length of the file on disk, not a count of events.
        Assert.Equal(New FileInfo(Path.Combine(dir, "Application.evtx")).Length, dt.Rows(0)("FileSize"))
    End Sub

    <Fact>
    Public Sub Evt_LogNameAllLogsAndPath()
        Dim dir = WriteLogs()
        Dim dt = Query("Application", $"-i:EVT -LogsFolder:""{dir}""", "SELECT EventId, EventTypeName, ProviderName, TimeCreated, Message FROM t")
        Assert.Equal(New Object() {100L, 200L, 300L}, Column(dt, "EventId"))
        Assert.Equal(New Object() {"Information", "Warning", "Error"}, Column(dt, "EventTypeName"))
        Assert.Equal("Text: started", dt.Rows(0)("Message"))
        ' DateTime equality ignores Kind, so this passes only when the UTC value comes back with
        ' the same clock time rather than shifted to local time.
        Assert.Equal(New DateTime(2026, 1, 1, 9, 0, 0), CDate(dt.Rows(1)("TimeCreated")))

        ' "(all logs)" skips a log that can't be read; naming that log fails.
        IO.File.WriteAllText(Path.Combine(dir, "Broken.evtx"), "not an event log")
        ' Four rows are the three Application events plus the Operational one; the unreadable
        ' Broken.evtx adds none and does not stop the query.
        Assert.Equal(4, Query("(all logs)", $"-i:EVT -LogsFolder:""{dir}""").Rows.Count)
        Assert.ThrowsAny(Of Exception)(Function() Query("Broken", $"-i:EVT -LogsFolder:""{dir}"""))
        ' A wildcard path with no LogsFolder option selects files directly, and only the
        ' Operational file matches.
        Dim critical = Query(Path.Combine(dir, "*Operational.evtx"), "-i:EVT", "SELECT EventTypeName, LogName FROM t")
        Assert.Equal("Critical", critical.Rows.Cast(Of DataRow).Single()("EventTypeName"))
        Assert.Equal("Microsoft-Windows-Test/Operational", critical.Rows(0)("LogName"))
    End Sub

    <Fact>
    Public Sub EvtxECmd_ReadsTheFile()
        Dim dir = WriteLogs()
        Dim dt = Query(Path.Combine(dir, "Application.evtx"), $"-i:EVTXECMD -MapsDirectory:""{dir}""", "SELECT EventId, Level, Provider, PayloadData1, SourceFile FROM t")
        Assert.Equal(New Object() {100L, 200L, 300L}, Column(dt, "EventId"))
        Assert.Equal(New Object() {"Information", "Warning", "Error"}, Column(dt, "Level"))
        Assert.Equal("Text: started", dt.Rows(0)("PayloadData1"))
        Assert.Equal(Path.Combine(dir, "Application.evtx"), dt.Rows(2)("SourceFile"))
    End Sub

    <Fact>
    Public Sub EvtXP_ReadsTheLocalEventLogStore()
        Dim store = Path.GetDirectoryName(WriteFile("readme.txt", ""))
        ' A "local:" value makes Mono's EventLog keep its logs under the given folder.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & store)
        Try
            ' CreateEventSource fails for a source that already exists, hence the check.
            If Not EventLog.SourceExists("LptSource") Then EventLog.CreateEventSource("LptSource", "LptLog")
            EventLog.WriteEntry("LptSource", "first entry", EventLogEntryType.Information, 11)
            EventLog.WriteEntry("LptSource", "second entry", EventLogEntryType.Error, 12)
            ' ReverseDirection OFF returns entries oldest first, so 11 comes before 12.
            Dim dt = Query("LptLog", "-i:EVTXP -ReverseDirection:OFF", "SELECT EventID, EventTypeName, Message, Source FROM t")
            Assert.Equal(New Object() {11L, 12L}, Column(dt, "EventID"))
            Assert.Equal(New Object() {"Information", "Error"}, Column(dt, "EventTypeName"))
            Assert.Equal("second entry", dt.Rows(1)("Message"))
        Finally
            ' The variable is cleared in Finally because it is process-wide, and later code would
            ' otherwise read the same store.
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
        End Try
    End Sub
End Class
