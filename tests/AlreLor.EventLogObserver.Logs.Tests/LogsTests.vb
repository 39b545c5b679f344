' Drives the running program through its shared ProgramWindow fixture to check opening logs of
' each kind, the event-log view's query handling, the event-log tree and several main commands.
' Each test first queues answers for the dialogs it expects. It then posts the command to the
' program's UI thread with Post, so a modal dialog can open without blocking the test, and polls
' with WaitFor or WaitForGrid until a result grid appears. Because every test sees the same
' program and its open windows, views are found by caption, taking the last match. Expected values
' come from the fixture's System.evtx (events 101–103) and Application.evtx (101–104, only the
' first at level 2).
Imports System.Threading
Imports AlreLor.EventLogObserver
Imports AlreLor.EventLogObserver.FilesTreeBrowser
Imports AlreLor.LplTextEditor

''' <summary>Opening logs of each kind, the event-log view's queries, the event-log tree and the main commands.</summary>
<Collection("Program")>
Public Class LogsTests

    Private ReadOnly P As ProgramWindow

    Public Sub New(program As ProgramWindow)
        P = program
        ' xUnit builds a new instance for every test, so this runs before each one and drops any
        ' answer a failed test left unused.
        P.ForgetAnswers()
    End Sub

    ''' <summary>
    ''' Cells are compared as text, so EventID 101 reads "101"; rows keep the table's order.
    ''' </summary>
    Private Function Values(t As DataTable, column As String) As String()
        Return t.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r(column))).ToArray()
    End Function

    ''' <summary>
    ''' The Open answer is queued before posting, since OpenFile may show a file dialog; it is
    ''' confirmed with the name it was given, and the grid is then awaited under the file's name as
    ''' caption.
    ''' </summary>
    Private Function OpenThroughDialog(path As String) As DataTable
        P.AnswerFileDialogOpen()
        P.Post(Sub() P.Main.OpenFile(path))
        Return P.WaitForGrid(IO.Path.GetFileName(path))
    End Function

    <Fact>
    Public Sub OpenFileShowsTheRowsOfEachKindOfLog()
        ' A file dropped on the main window goes the same way.
        Dim dropped = P.MakeFile("open.csv", "Name,Value" & vbLf & "alpha,1" & vbLf & "beta,2" & vbLf)
        P.AnswerFileDialogOpen()
        ' The drop handler is private, so it is called by reflection on the UI thread, with the
        ' Open answer already queued.
        P.Post(Sub() ProgramWindow.CallPrivate(P.Main, "Form1_DragDrop", P.Main,
                   New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {dropped}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)))
        Dim csv = P.WaitForGrid("open.csv")
        Assert.Equal({"alpha", "beta"}, Values(csv, "Name"))

        Dim tsv = OpenThroughDialog(P.MakeFile("open.tsv", "Name" & vbTab & "Value" & vbLf & "gamma" & vbTab & "3" & vbLf))
        Assert.Equal({"gamma"}, Values(tsv, "Name"))

        ' The #Fields line names the columns, which gives the sc-status column asserted below.
        Dim w3c = OpenThroughDialog(P.MakeFile("iis.log", "#Software: IIS" & vbLf & "#Fields: date time cs-uri-stem sc-status" & vbLf &
                                               "2026-01-01 00:00:01 /index.html 200" & vbLf & "2026-01-01 00:00:02 /missing 404" & vbLf))
        Assert.Equal({"200", "404"}, Values(w3c, "sc-status"))

        Dim text = OpenThroughDialog(P.MakeFile("notes.txt", "first line" & vbLf & "second line" & vbLf))
        Assert.Equal({"first line", "second line"}, Values(text, "Text"))

        ' EVT (filter 1) with the file's events, errors first.
        Dim evtx = OpenThroughDialog(IO.Path.Combine(P.LogsFolder, "System.evtx"))
        ' Three rows, one for each event the fixture wrote to System.evtx.
        Assert.Equal(3, evtx.Rows.Count)

        ' A .sql file opens its query in the editor; running it shows its rows.
        Dim shown As String = Nothing
        ' Records the editor's Text and confirms it, so the query then runs.
        P.Answer(Of frmMultilineHighlightTextBox)(Sub(f)
                                                      shown = f.Text
                                                      f.btnOk.PerformClick()
                                                  End Sub)
        OpenThroughDialog(P.MakeFile("q.sql", "SELECT 'from sql' AS what" & vbLf))
        ' The view's caption is not known here, so it is found by a result table with a "what"
        ' column.
        Dim sqlView = ProgramWindow.WaitFor(Function() Application.OpenForms.OfType(Of frmEventLogView)().FirstOrDefault(Function(f) ProgramWindow.ResultTable(f)?.Columns.Contains("what")), 60)
        Assert.Contains("from sql", shown)
        Assert.Equal("from sql", ProgramWindow.ResultTable(sqlView).Rows(0)("what"))

        ' Saved dashboard data opens the dashboard view, with no file dialog and no text-lines grid.
        Dim dashboard = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UserDocs", "DefaultDashboard.EventLogObserver")
        P.Post(Sub() P.Main.OpenFile(dashboard))
        Assert.NotNull(ProgramWindow.WaitFor(Function() Application.OpenForms.OfType(Of frmDashboardView)().FirstOrDefault(), 60))
        ' Waits so that a wrong window, such as a file dialog or a text-lines grid, has time to
        ' appear before the assertion checks for its absence.
        Thread.Sleep(2000)
        Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(f) TypeOf f Is frmEventLogView AndAlso f.Text = "DefaultDashboard.EventLogObserver" OrElse f.GetType().DeclaringType Is GetType(CommonDialog))
    End Sub

    <Fact>
    Public Sub EditCommandLineOpensTheDashboardFileInTheDesigner()
        Dim dashboard = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UserDocs", "DefaultDashboard.EventLogObserver")
        Dim ctx = AlreLor.CommonServiceProviders.AppContext
        ' The application context is shared, so its command line is saved here and restored in
        ' Finally.
        Dim started = ctx.CommandLine
        ctx.CommandLine = New AlreLor.RunningApplication.CommandLineArguments({"-edit:" & dashboard})
        Try
            P.Post(Sub() ProgramWindow.CallPrivate(P.Main, "ProcessCommandLine"))
            Dim designer = ProgramWindow.WaitFor(Function() Application.OpenForms.OfType(Of frmDashboardEdit)().FirstOrDefault(Function(f) f.OpendedFile?.Path = dashboard), 60)
            Assert.NotNull(designer)
            Dim items = DirectCast(ProgramWindow.Member(designer, "DashboardDesigner1"), DevExpress.DashboardWin.DashboardDesigner).Dashboard.Items
            ' Compares against the item count read straight from the file; NotEmpty keeps the
            ' check from passing with zero on both sides.
            Assert.Equal(EventLogObserverCommon.EventLogObserverFile.OpenFile(dashboard, "").DashboardObjects(0).Items.Count, items.Count)
            Assert.NotEmpty(items)
            ' Closed on the UI thread so that later tests don't find the designer open.
            P.Main.Invoke(Sub() designer.Close())
        Finally
            ctx.CommandLine = started
        End Try
    End Sub

    <Fact>
    Public Sub EventLogViewPreprocessesSplitsAndCancelsQueries()
        Dim view As frmEventLogView = Nothing
        ' The view is created and opened on the UI thread, where its controls must live.
        P.Main.Invoke(Sub()
                          view = New frmEventLogView With {.Text = "batches"}
                          P.Main.OpenMdiForm(view)
                      End Sub)
        Dim path = IO.Path.Combine(P.LogsFolder, "Application.evtx")
        ' The included file defines the virtual table logs over Application.evtx, read as EVT.
        Dim include = P.MakeFile("create.sql", $"CREATE VIRTUAL TABLE logs USING ParsingModule('{path}', '-i:EVT');")
        ' INCLUDE FILE, a define, inline VB (on by default), a UNION batch, a failing GO batch and a
        ' UNION batch after it.
        Dim qry = "-- define: Lvl 2" & vbCrLf &
                  "-- INCLUDE FILE: " & include & vbCrLf &
                  "SELECT EventID FROM logs WHERE Level = #Lvl#" & vbCrLf & "UNION" & vbCrLf &
                  "SELECT EventID FROM logs WHERE EventID = <% Output.Append(100 + 4) %>" & vbCrLf & "GO" & vbCrLf &
                  "SELECT * FROM no_such_table" & vbCrLf & "UNION" & vbCrLf &
                  "SELECT 999 AS EventId" & vbCrLf
        ' ExecuteQuery continues on the UI thread, so it is started there and its grid awaited here.
        P.Post(Sub() view.ExecuteQuery(qry))
        Dim t = ProgramWindow.WaitFor(Function() ProgramWindow.ResultTable(view), 120)
        If t Is Nothing Then Assert.Fail(P.Describe())
        ' Level = 2 matches only event 101, and the inline VB writes 104, so the UNION yields 101
        ' and 104. They are sorted because the UNION's row order is not asserted.
        Assert.Equal({"101", "104"}, Values(t, "EventID").OrderBy(Function(x) x).ToArray())
        Dim ds = DirectCast(ProgramWindow.GridOf(view).DataSource, DataSet)
        ' The no_such_table batch fails and leaves a table whose name starts with this text.
        Assert.Contains(ds.Tables.Cast(Of DataTable)(), Function(x) x.TableName.StartsWith("COMMAND EXECUTION ERROR ON BATCH"))
        ' The UNION after the failed batch joins the last result, not the error table.
        Assert.Contains(ds.Tables.Cast(Of DataTable)(), Function(x) x.Columns.Contains("EventID") AndAlso Values(x, "EventID").Contains("104") AndAlso Values(x, "EventID").Contains("999"))

        ' Reload while a long query runs cancels it; the next Reload runs the last good query again.
        Dim reload As New DevExpress.XtraBars.BarButtonItem With {.Tag = "Reload"}
        Dim running As Task(Of String) = Nothing
        ' Invoke is used here, rather than Post, so the returned Task can be kept. The recursive
        ' count to 20 million is still running after the 1.5 s sleep.
        P.Main.Invoke(Sub() running = view.ExecuteQuery("WITH RECURSIVE c(x) AS (SELECT 1 UNION ALL SELECT x + 1 FROM c LIMIT 20000000) SELECT x FROM c"))
        Thread.Sleep(1500)
        Assert.False(running.IsCompleted)
        P.Main.Invoke(Sub() view.ExecuteCommand(reload, Nothing))
        Assert.True(running.Wait(20000))
        ' Proves the second query ended early: at least one row, but fewer than its full 20
        ' million.
        Assert.InRange(ProgramWindow.ResultTable(view).Rows.Count, 1, 19999999)
    End Sub

    <Fact>
    Public Sub CreateMapForAnEvtxECmdRowSavesTheEditedMap()
        Dim view As frmEventLogView = Nothing
        P.Main.Invoke(Sub()
                          view = New frmEventLogView With {.Text = "evtxecmd"}
                          ' Input type and source are set before the view opens, so GetQuery
                          ' builds the EVTXECMD query over System.evtx.
                          view.QueryOptions.InputType = "EVTXECMD"
                          view.QueryOptions.DataSourcePath = IO.Path.Combine(P.LogsFolder, "System.evtx")
                          P.Main.OpenMdiForm(view)
                      End Sub)
        P.Post(Sub() view.ExecuteQuery(view.QueryOptions.GetQuery()))
        Dim rows = ProgramWindow.WaitFor(Function() ProgramWindow.ResultTable(view), 120)
        If rows Is Nothing Then Assert.Fail(P.Describe())
        Assert.Equal(3, rows.Rows.Count)

        Dim mapFile = IO.Path.Combine(P.Folder, "System_ProvSystem_101.map")
        Dim template As String = Nothing
        ' Captures the map template shown in the editor, then confirms it.
        P.Answer(Of frmMultilineHighlightTextBox)(Sub(f)
                                                      template = f.Text
                                                      f.btnOk.PerformClick()
                                                  End Sub)
        ' The Save dialog gets the map file's full path as its name.
        P.AnswerFileDialog("Save", mapFile)
        P.Post(Sub()
                   Dim grid = ProgramWindow.GridOf(view).ActiveGridControl
                   Dim menu As New DevExpress.Utils.Menu.DXPopupMenu()
                   ' Calls the row-indicator menu handler for row 0 with an empty menu for it to
                   ' fill, then clicks the item by its caption.
                   ProgramWindow.CallPrivate(view, "UcDatasetGridView1_CreateRowIndicatorContextMenuEvent", grid, menu, 0)
                   menu.Items.Cast(Of DevExpress.Utils.Menu.DXMenuItem)().Single(Function(i) i.Caption = "Create map for this event").GenerateClickEvent()
               End Sub)
        ' The map is written after both dialogs are answered, so the test polls for the file.
        Assert.NotNull(ProgramWindow.WaitFor(Function() If(File.Exists(mapFile), mapFile, Nothing), 60))
        Assert.Contains("EventId: 101", File.ReadAllText(mapFile))
        Assert.Contains("Channel: System", template)
    End Sub

    <Fact>
    Public Sub EventLogTreeListsLogsWithCountsAndOpensOne()
        Dim tree = ProgramWindow.AllControls(P.Main).OfType(Of ucComputerEventLogsTreeBrowser)().Single()
        Dim tl = DirectCast(ProgramWindow.Member(tree, "TreeList1"), DevExpress.XtraTreeList.TreeList)
        ' LoadNode fills the first node's children, one per log, with the record count kept in
        ' each node's info.
        P.Main.Invoke(Sub() ProgramWindow.CallPrivate(tree, "LoadNode", tl.Nodes(0)))
        Dim logs = tl.Nodes(0).Nodes.Cast(Of DevExpress.XtraTreeList.Nodes.TreeListNode)().
            Select(Function(n) CType(n.GetValue(ProgramWindow.Member(tree, "colName")), ComputerEventsTreeNodeInfo)).ToDictionary(Function(i) i.Name, Function(i) Convert.ToInt64(i.EventLogInfo("RecordCount")))
        ' (all logs) adds the two logs: 4 Application plus 3 System gives 7.
        Assert.Equal(7L, logs("(all logs)"))
        Assert.Equal(4L, logs("Application"))
        Assert.Equal(3L, logs("System"))

        P.Post(Sub() tree.OpenLogViewer("System", "(local)"))
        ' The "(local)" computer shows up as "[local]" in the view's caption.
        Dim t = P.WaitForGrid("System [local]")
        Assert.Equal(3, t.Rows.Count)
    End Sub

    <Fact>
    Public Sub NewQueryCommandRunsTheEditedQueryOverTheSystemLog()
        P.Answer(Of frmMultilineHighlightTextBox)(Sub(f)
                                                      ' Narrows the offered query to EventID only, so the
                                                      ' grid has that column.
                                                      f.Text = f.Text.Replace("SELECT *", "SELECT EventID")
                                                      f.btnOk.PerformClick()
                                                  End Sub)
        P.Post(Sub() ProgramWindow.CallPrivate(P.Main, "NewCustomQuery"))
        Dim t = P.WaitForGrid("Custom Query")
        ' The three System events, in the order the grid shows them.
        Assert.Equal({"101", "102", "103"}, Values(t, "EventID"))
    End Sub

    <Fact>
    Public Sub AdvancedGridPropertiesFromTheRibbonShowTheGridInThePropertiesPanel()
        OpenThroughDialog(P.MakeFile("props.csv", "Name,Value" & vbLf & "a,1" & vbLf))
        Dim view = Application.OpenForms.OfType(Of frmEventLogView)().Last(Function(f) f.Text = "props.csv")
        Dim grid = ProgramWindow.GridOf(view)
        Dim item = grid.Ribbon.Items.Cast(Of DevExpress.XtraBars.BarItem)().Single(Function(i) i.Caption = "Advanced Grid Properties")
        Assert.NotEqual(DevExpress.XtraBars.BarItemVisibility.Never, item.Visibility)
        P.Main.Invoke(Sub() item.PerformClick())
        ' Clicking puts the grid's active view into the main window's properties panel, checked by
        ' reference.
        Assert.Same(grid.ActiveGridControl.ActiveView, P.Main.PropertiesObject)
    End Sub

    <Fact>
    Public Sub ConfigureDataSourceRunsTheQueryItBuilds()
        Dim csv = OpenThroughDialog(P.MakeFile("cfg.csv", "Name,Value" & vbLf & "a,1" & vbLf & "b,5" & vbLf & "c,9" & vbLf))
        Dim view = Application.OpenForms.OfType(Of frmEventLogView)().Last(Function(f) f.Text = "cfg.csv")
        P.Answer(Of frmConfiugreDataSource)(Sub(f)
                                                ' The filter drops b, and Name sorted descending
                                                ' orders the rest, so of a, b, c the result is c, a.
                                                DirectCast(ProgramWindow.Member(f, "FilterEditorControl1"), DevExpress.DataAccess.UI.FilterEditorControl).FilterString = "[Name] <> 'b'"
                                                Dim order = DirectCast(ProgramWindow.Member(f, "ddlOrderBy"), DevExpress.XtraEditors.ComboBoxEdit)
                                                order.SelectedIndex = order.Properties.Items.IndexOf("Name")
                                                DirectCast(ProgramWindow.Member(f, "ddlDesceding"), DevExpress.XtraEditors.ComboBoxEdit).EditValue = "Descending"
                                                DirectCast(ProgramWindow.Member(f, "btnOk"), Button).PerformClick()
                                            End Sub)
        P.Post(Sub() ProgramWindow.CallPrivate(view, "ConfigureDataSource"))
        ' Waits for exactly two rows, since the grid first holds the three rows of the file's own
        ' query.
        Dim t = ProgramWindow.WaitFor(Function()
                                          Dim r = ProgramWindow.ResultTable(view)
                                          Return If(r IsNot Nothing AndAlso r.Rows.Count = 2, r, Nothing)
                                      End Function, 60)
        Assert.NotNull(t)
        Assert.Equal({"c", "a"}, Values(t, "Name"))
    End Sub
End Class
