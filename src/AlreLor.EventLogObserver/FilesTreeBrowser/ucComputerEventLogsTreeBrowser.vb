' A WinForms user control lists computers as top-level tree nodes and loads each computer's event
' log names beneath them on first expansion. It splits names on hyphens and slashes into nested
' group nodes. Ribbon clicks go through ExecuteCommand or RibbonButtonCheckStateChanged, and
' right-click menus go through ExecuteMenuLogCommand or ExecuteMenuComputerCommand. The Computers
' list is the shared state: adding computers, loading a workspace and deleting a computer all
' change it, and RefreshData then rebuilds the root nodes from it through LoadData and
' LoadNode(Nothing). Every node keeps a ComputerEventsTreeNodeInfo in its colName cell and a
' string in Tag. Opening a log builds an EVT query, adding a -Computers option for any machine
' other than "(local)".
Imports System.IO
Imports AlreLor.Services
Imports AlreLor.Services.RunningApplication
Imports AlreLor.Utilities
Imports AlreLor.Extensions
Imports AlreLor.WinForms
Imports DevExpress.Utils
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors.Controls
Imports Humanizer

Namespace FilesTreeBrowser
''' <summary>
''' Tree browser over computers and their event logs; node data lives in colName cells, and lookup
''' keys live in node tags.
''' </summary>
Public Class ucComputerEventLogsTreeBrowser

    ''' <summary>
    ''' Backing field for Images; nothing else in this class reads it.
    ''' </summary>
    Private m_Images As DevExpress.Utils.Images

    Public Property FileSearchPattern As String = "*.*"

    Public Property HideExtension As Boolean = True

    Public Property Images As DevExpress.Utils.Images
        Get
            Return m_Images
        End Get
        Set(value As DevExpress.Utils.Images)
            m_Images = value
        End Set
    End Property

    Public Property LoadAllItemsRecursive As Boolean = False

    ''' <summary>
    ''' Names shown as root nodes, where "(local)" marks this machine. LoadNode trims each entry,
    ''' the Load handler seeds "(local)", and SaveWorkspace writes the root node tags rather than
    ''' this list.
    ''' </summary>
    Public Property Computers As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Receives a ribbon item's Tag, or its Caption when the Tag is empty. Unknown commands throw,
    ''' and RibbonControl1_ItemClick catches and reports the exception.
    ''' </summary>
    Protected Overridable Sub ExecuteCommand(command As String)
        ' Clears exceptions collected by earlier commands so reports relate to this command; the
        ' null-conditional skips the call when no service is registered.
        GlobalExcStackReportingException.GlobalExceptionStackService?.Exceptions.Clear()

        ' Trailing spaces and dots are stripped, so a caption such as "Add Computer..." matches
        ' the case "Add Computer".
        Select Case command.TrimEnd(" "c, "."c)
            Case "Add Computer"
                ' Personal licenses stop here, before any prompt is shown or any state changes.
                If CommonServiceProviders.AppContext.Extensions.License.LicenseType() = ILicenseHelpersService.LicenseTypeEnum.LicensePersonal Then
                    GlobalAppProperties.MessageBoxes.ShowWarning("This feature is not available with free personal license. Please purchase a full commercial (for-profit) license.", "")
                    Return
                End If
                Dim computerNames As String = AlreLor.WinForms.InputBox.Show("Enter the network computer name or comma separated list of computers.", "Remote computer", "(local)")
                ' A cancelled or blank input leaves Computers and the tree untouched.
                If String.IsNullOrWhiteSpace(computerNames) Then Exit Select

                Dim refreshNeeded = False
                ' Example: " srv1, (LOCAL) ,srv1" yields "srv1", then "(local)", then a duplicate
                ' warning for the second "srv1". Empty items between commas are skipped.
                For Each computer As String In computerNames.Split(","c)
                    computer = computer?.Trim()
                    If String.IsNullOrWhiteSpace(computer) Then Continue For
                    ' Normalises every casing of the local marker to "(local)". Other names are
                    ' compared case-sensitively by Contains, so "SRV1" and "srv1" would both be
                    ' added.
                    If computer.Equals("(local)", StringComparison.OrdinalIgnoreCase) Then computer = "(local)"

                    If Me.Computers.Contains(computer) Then
                        GlobalAppProperties.MessageBoxes.ShowWarning($"There is already computer with name {computer}", "")
                        Continue For
                    End If
                    Me.Computers.Add(computer)
                    refreshNeeded = True
                Next

                ' The tree is rebuilt only when at least one new name was accepted.
                If Not refreshNeeded Then Exit Select

                ' Sorting ignoring case orders the root nodes alphabetically. RefreshData then
                ' rebuilds every root, so logs loaded earlier must be expanded again.
                Me.Computers.Sort(StringComparer.OrdinalIgnoreCase)

                RefreshData()

            Case "Load workspace"
                If CommonServiceProviders.AppContext.Extensions.License.LicenseType() = ILicenseHelpersService.LicenseTypeEnum.LicensePersonal Then
                    GlobalAppProperties.MessageBoxes.ShowWarning("This feature is not available on free license. Please purchase a full commercial (for profit) use.", "")
                    Return
                End If
                LoadWorkspace()

            Case "Save workspace"
                SaveWorkspace()

            Case "New folder"

            ' Both casings are listed because the command may come from a Tag as well as from a
            ' Caption.
            Case "refresh", "Refresh", "Reload", "reload"
                RefreshData()

            Case "System Menu"
                ShowSystemMenu()

            Case "Properties"
                ' Reachable only from the Properties button, which InitToolbar adds only when a
                ' debugger is attached.
                Dim propertiesForm = New frmProperties()
                propertiesForm.Show()
                propertiesForm.SelectedObject = RibbonControl1.Pages(0).Groups(0)

            Case Else
                Throw New NotImplementedException("Undefined menu command: " & command)
        End Select
    End Sub

    ''' <summary>
    ''' Reads one computer name per line and skips blank lines and lines starting with "#", which is
    ''' the format SaveWorkspace writes. A cancelled dialog returns before anything is cleared.
    ''' </summary>
    Private Sub LoadWorkspace()
        Dim fileName = CommonServiceProviders.CommonDialogs.ShowOpenFile("ELOB Workspace *.elobwspc|*.elobwspc|All files *.*|*.*", 0, GlobalProperties.AppContext.UserDocsFolder)
        If String.IsNullOrWhiteSpace(fileName) Then Return

        Me.TreeList1.ClearNodes()
        Me.Computers.Clear()
        For Each computer As String In System.IO.File.ReadAllLines(fileName)
            If String.IsNullOrWhiteSpace(computer) OrElse computer.StartsWith("#") Then Continue For
            Me.Computers.Add(computer)
        Next
        ' An empty workspace falls back to the local machine, so the rebuilt tree always has at
        ' least one root.
        If Me.Computers.Count = 0 Then Me.Computers.Add("(local)")
        RefreshData()
    End Sub

    ''' <summary>
    ''' Writes the tags of the top-level nodes only; for roots these are the trimmed computer names
    ''' set by SetNodeInfo. The two header lines start with "#", so LoadWorkspace skips them when
    ''' the file is read back.
    ''' </summary>
    Private Sub SaveWorkspace()
        Dim fileName = CommonServiceProviders.CommonDialogs.ShowSaveFile("ELOB Workspace", "ELOB Workspace *.elobwspc|*.elobwspc|All files *.*|*.*", GlobalProperties.AppContext.UserDocsFolder, 0)
        If String.IsNullOrWhiteSpace(fileName) Then Return

        Dim sb = New System.Text.StringBuilder
        sb.AppendLine("# Event Log Observer Workspace File")
        sb.AppendLine("# Computers")
        For Each node As DevExpress.XtraTreeList.Nodes.TreeListNode In TreeList1.Nodes
            Dim computer As String = node.Tag?.ToString
            If Not String.IsNullOrWhiteSpace(computer) Then sb.AppendLine(computer)
        Next

        System.IO.File.WriteAllText(fileName, sb.ToString)
    End Sub

    Private Sub ShowSystemMenu()
        Dim info = GetSelectedNodeInfo()
        If info Is Nothing Then Exit Sub
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' A check item whose caption equals a column caption toggles that column's visibility and
    ''' returns. Otherwise only "Show checkboxes" is recognised, and anything else throws.
    ''' </summary>
    Protected Overridable Sub RibbonButtonCheckStateChanged(command As String, bChecked As Boolean)
        For Each col As DevExpress.XtraTreeList.Columns.TreeListColumn In TreeList1.Columns
            If col.Caption <> command Then Continue For

            col.Visible = bChecked
            Exit Sub
        Next

        Select Case command
            Case "Show checkboxes"
                TreeList1.OptionsView.ShowCheckBoxes = bChecked
            Case Else
                Throw New NotImplementedException("Undefined button check command:  " & command)
        End Select
    End Sub

    ''' <summary>
    ''' Children load only when the node has none yet, so the first expansion queries the logs and
    ''' later expansions reuse the nodes already built. A failure cancels the expansion.
    ''' </summary>
    Private Sub TreeList1_BeforeExpand(sender As Object, e As BeforeExpandEventArgs) Handles TreeList1.BeforeExpand
        Try
            e.CanExpand = True
            If e.Node.Nodes.Count = 0 Then LoadNode(e.Node)
        Catch ex As Exception
            e.CanExpand = False
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the info object as the colName cell value, where GetNodeInfo reads it back, and sets
    ''' Tag to its Name. Group nodes later overwrite that Tag with their path. Returns Nothing when
    ''' the node is Nothing.
    ''' </summary>
    Protected Function SetNodeInfo(node As DevExpress.XtraTreeList.Nodes.TreeListNode, ni As ComputerEventsTreeNodeInfo) As ComputerEventsTreeNodeInfo
        If node Is Nothing Then Return Nothing
        node.SetValue(Me.colName, ni)
        node.Tag = ni.Name
        Return ni
    End Function

    ''' <summary>
    ''' Runs in two modes: Nothing builds one root per entry in Computers, and a node rebuilds that
    ''' computer's log children from an in-memory SQLite query. The wait cursor is restored in
    ''' Finally on every path.
    ''' </summary>
    Private Sub LoadNode(parentNode As DevExpress.XtraTreeList.Nodes.TreeListNode)
        Dim holderCursor As Cursor = Cursor.Current
        Try
            Cursor.Current = Cursors.WaitCursor

            ' Root mode appends without clearing, so callers such as LoadData must clear the tree
            ' first.
            If parentNode Is Nothing Then
                For Each computer In Me.Computers
                    computer = computer.Trim
                    Dim n = TreeList1.AppendNode(computer, parentNode)
                    Dim ntype = New ComputerEventsTreeNodeInfo(n, Nothing, computer)

                    ' The expand button shows with no children present, and the first expansion
                    ' then fills the node through BeforeExpand.
                    n.HasChildren = True
                    n.ImageIndex = GetImageIndex(ntype)
                    n.SelectImageIndex = GetSelectedImageIndex(ntype)
                    SetNodeInfo(n, ntype)
                Next

                Exit Sub
            End If

            ' Old children are removed so a reload does not duplicate them. HasChildren stays
            ' False unless at least one log row arrives.
            parentNode?.Nodes?.Clear()
            parentNode.HasChildren = False
            Dim computerName = GetNodeInfo(parentNode).Name
            Dim computerParam = ""
            ' Example: "srv1" gives ` -Computers:"srv1"`, so the module options become `-i:EVT
            ' -Computers:"srv1"`. For "(local)" in any casing, no computer option is passed.
            If Not computerName.Equals("(local)", StringComparison.OrdinalIgnoreCase) Then computerParam = " -Computers:""" & computerName.ToEscapedCSharpLiteral(False) & """"

            Dim dt1 = New DataTable
            ' The in-memory database lives only for this block; the rows stay in dt1 after the
            ' connection is disposed.
            Using cnn As New SQLite.SQLiteConnection($"Data Source=:memory:;Version=3;New=True;")
                ' The virtual table's rows supply the columns read below, among them LogName,
                ' ComputerName, RecordCount and StatusDescription.
                Dim query = $"CREATE VIRTUAL TABLE temp.evtlognames USING ParsingModule('lognames', '-i:EVT{computerParam}');" & Environment.NewLine
                ' With LoadEmptyWindowsEvents off, logs with zero records are left out. Ordering
                ' by LogName creates the group nodes in name order.
                If MyAppSettings.Options.LoadEmptyWindowsEvents Then
                    query &= $"SELECT * FROM evtlognames ORDER BY LogName;"

                Else
                    query &= $"SELECT * FROM evtlognames WHERE RecordCount > 0  ORDER BY LogName;"

                End If
                Dim da As New SQLite.SQLiteDataAdapter(query, cnn)
                da.Fill(dt1)
            End Using

            ' Adds a synthetic "(all logs)" row as the first child. Its count is the sum of all
            ' rows, so counts 10, 0 and 5 give 15. The guard also keeps SUM away from an empty
            ' table, where the result would be DBNull and the conversion would fail.
            If dt1.Rows.Count > 0 Then
                Dim dr1 = dt1.NewRow
                dr1("LogName") = "(all logs)"
                dr1("ComputerName") = dt1.Rows(0)("ComputerName")
                Dim ToltalRecordCount As Long = Convert.ToInt64(dt1.Compute("SUM(RecordCount)", String.Empty))
                dr1("RecordCount") = ToltalRecordCount
                dr1("StatusDescription") = "Ok"
                dt1.Rows.InsertAt(dr1, 0)
            End If

            ' Each item is indexed by column name, as info("LogName") and the later ContainsKey
            ' checks on EventLogInfo rely on.
            Dim dynamicEnumerable = dt1.AsDynamicEnumerable()

            ' Each match is a run of characters other than '-' and '/'.
            ' "Microsoft-Windows-Kernel-Power/Operational" gives five matches: Microsoft, Windows,
            ' Kernel, Power and Operational.
            Dim rex As New System.Text.RegularExpressions.Regex("([^\-\/]+)",
                                    System.Text.RegularExpressions.RegexOptions.Compiled Or
                                    System.Text.RegularExpressions.RegexOptions.Singleline Or
                                    System.Text.RegularExpressions.RegexOptions.CultureInvariant)

            ' Every match except the last becomes a group level. In the example above, groups
            ' Microsoft\Windows\Kernel\Power are created, and the log node sits under Power. A
            ' name with no separator, such as "System" or "(all logs)", goes straight under the
            ' computer.
            For Each info In dynamicEnumerable
                parentNode.HasChildren = True
                Dim logName = CType(info("LogName"), String)
                Dim lname = parentNode
                Dim iname = 0
                Dim matches = rex.Matches(logName)
                ' The path key starts with the computer name and ends every segment with a
                ' backslash, for example "srv1\Microsoft\Windows\". The same group under two
                ' computers therefore gets two distinct keys.
                Dim fname = $"{computerName}\"
                While iname < matches.Count - 1
                    Dim mvalue = matches(iname).Value
                    fname &= mvalue & "\"
                    ' Searches the whole tree, so a group created for an earlier log with the same
                    ' prefix is reused instead of duplicated.
                    Dim lnode = FindNodeByTag(fname)

                    If lnode Is Nothing Then
                        lnode = TreeList1.AppendNode(mvalue, lname)
                        lname = lnode
                        Dim ntype = New ComputerEventsTreeNodeInfo(lnode, Nothing, mvalue) With {.Type = ComputerEventsTreeNodeInfo.VirtualNodeType.Group}
                        lnode.HasChildren = True
                        lnode.ImageIndex = GetImageIndex(ntype)
                        lnode.SelectImageIndex = GetSelectedImageIndex(ntype)
                        SetNodeInfo(lnode, ntype)
                        ' Replaces the Name tag set by SetNodeInfo with the path key, so later
                        ' FindNodeByTag calls match on the full path.
                        lnode.Tag = fname
                    End If
                    lname = lnode
                    iname = iname + 1
                End While

                ' The log node shows the full log name, not only its last segment.
                Dim n = TreeList1.AppendNode(info("LogName"), lname)
                ' The parent info is the computer's, not the group's, so the double-click handler
                ' gets the computer name from Parent.Name. EventLogInfo keeps the row that the
                ' column display handler reads.
                Dim ni = New ComputerEventsTreeNodeInfo(n, GetNodeInfo(parentNode), CType(info("LogName"), String)) With {.EventLogInfo = info}
                ni.Type = ComputerEventsTreeNodeInfo.VirtualNodeType.Log
                n.HasChildren = False
                n.ImageIndex = GetImageIndex(ni)
                n.SelectImageIndex = GetSelectedImageIndex(ni)
                SetNodeInfo(n, ni)
            Next

            ' Expand.
            parentNode.Expand()
        Catch ex As UnauthorizedAccessException
            ' Access-denied failures, for example on a remote computer, are reported as warnings
            ' rather than as application errors.
            GlobalProperties.ExceptionHandler.HandleWarningException("Unauthorized Access. " & ex.Message, ex)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        Finally
            Cursor.Current = holderCursor
        End Try
    End Sub

    ''' <summary>
    ''' Resets the tree's nodes, focus, sorting and data source, then builds only the root nodes.
    ''' Log nodes load later on expansion.
    ''' </summary>
    Public Sub LoadData()
        Try
            Me.TreeList1.ClearNodes()
            Me.TreeList1.ClearFocusedColumn()
            Me.TreeList1.ClearDocument()
            Me.TreeList1.ClearColumnErrors()
            Me.TreeList1.ClearSorting()
            Me.TreeList1.DataSource = Nothing

            LoadNode(Nothing)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the ribbon as a flat set of buttons with page headers hidden and minimising disabled.
    ''' </summary>
    Private Sub InitToolbar()
        RibbonControl1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.Office2019
        RibbonControl1.ShowPageHeadersInFormCaption = DefaultBoolean.[True]
        RibbonControl1.MdiMergeStyle = DevExpress.XtraBars.Ribbon.RibbonMdiMergeStyle.Default
        RibbonControl1.ShowPageHeadersMode = DevExpress.XtraBars.Ribbon.ShowPageHeadersMode.Hide
        RibbonControl1.AllowMinimizeRibbon = False

        ' ExecuteCommand compares the item's Tag or Caption after stripping trailing dots, so "Add
        ' Computer..." reaches the "Add Computer" case.
        Dim menu As List(Of String) = (New String() {}).ToList()
        menu.AddRange({
                           "Reload|Refresh", "",
                           "Add Computer...|Add", "",
                           "Load workspace...|Open",
                           "Save workspace...|Save"
                           })

        ' The Properties entry exists only under a debugger, which is also the only way to reach
        ' the "Properties" command.
        If Debugger.IsAttached Then
            menu.Add("")
            menu.Add("Properties")
        End If

        RibbonMenuHelpers.CreateRibbonButtons(RibbonControl1, menu.ToArray(), -1)
    End Sub

    ''' <summary>
    ''' Single selection, no dragging, no find panel and no filter editor. Right-clicking selects
    ''' the node under the cursor, which the popup menu commands then act on.
    ''' </summary>
    Private Sub InitOptions()

        With TreeList1
            .OptionsView.ShowCaption = False
            .OptionsView.ShowHorzLines = False
            .OptionsView.ShowVertLines = False
            .OptionsView.ShowIndicator = False
            .OptionsView.FocusRectStyle = DrawFocusRectStyle.RowFullFocus
            .OptionsView.ShowCaption = False
            .ShowButtonMode = ShowButtonModeEnum.ShowForFocusedCell
            .OptionsSelection.MultiSelect = False
            .OptionsSelection.InvertSelection = False
            .OptionsSelection.EnableAppearanceFocusedCell = False
            .OptionsSelection.UseIndicatorForSelection = True
            .OptionsSelection.SelectNodesOnRightClick = True
            .AllowDrop = False
            .OptionsDragAndDrop.AcceptOuterNodes = False
            .OptionsDragAndDrop.CanCloneNodesOnDrop = False
            .OptionsDragAndDrop.DragNodesMode = DragNodesMode.None
            .OptionsDragAndDrop.DropNodesMode = DropNodesMode.Default
            .OptionsDragAndDrop.ExpandNodeOnDrag = True
            .OptionsFind.AllowFindPanel = False
            .OptionsMenu.ShowAutoFilterRowItem = False
            .OptionsMenu.ShowConditionalFormattingItem = False
            .OptionsMenu.ShowFooterItem = False
            .OptionsFilter.AllowFilterEditor = False
        End With

        ' colName holds the node info objects that GetNodeInfo reads, so users cannot move or hide
        ' it.
        colName.OptionsColumn.AllowMove = False
        colName.OptionsColumn.AllowMoveToCustomizationForm = False
        colName.OptionsColumn.ShowInCustomizationForm = False

        ' The image indexes returned by GetImageIndex refer to positions in SvgImageCollection1.
        TreeList1.SelectImageList = SvgImageCollection1
        TreeList1.StateImageList = SvgImageCollection1
        TreeList1.ColumnsImageList = SvgImageCollection1
    End Sub

    ''' <summary>
    ''' Reads back the object SetNodeInfo stored in the colName cell. Returns Nothing for a Nothing
    ''' node, and the cast throws if the cell holds some other type.
    ''' </summary>
    Protected Function GetNodeInfo(node As DevExpress.XtraTreeList.Nodes.TreeListNode) As ComputerEventsTreeNodeInfo
        If node Is Nothing Then Return Nothing
        Dim ni = CType(node.GetValue(Me.colName), ComputerEventsTreeNodeInfo)
        Return ni
    End Function

    Protected Function GetSelectedNodeInfo() As ComputerEventsTreeNodeInfo
        Return GetNodeInfo(TreeList1.FocusedNode)
    End Function

    ''' <summary>
    ''' The design-time check keeps the designer from running runtime setup. The tree itself stays
    ''' empty until LoadData or RefreshData is called.
    ''' </summary>
    Private Sub ucComputerEventLogsTreeBrowser_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If DesignMode Then Return
        Me.Computers.Add("(local)")
        InitToolbar()
        InitOptions()
    End Sub

    ''' <summary>
    ''' colName keeps its default text. Every other cell starts blank, the Type column shows the
    ''' node type, and data columns are filled only for Log nodes from their EventLogInfo row.
    ''' </summary>
    Private Sub TreeList1_CustomColumnDisplayText(sender As Object, e As CustomColumnDisplayTextEventArgs) Handles TreeList1.CustomColumnDisplayText
        Try
            If e.Column Is colName Then Return
            e.DisplayText = ""
            Dim ni = GetNodeInfo(e.Node)
            If ni Is Nothing Then Return

            If e.Column Is colType Then e.DisplayText = ni.Type.ToString

            If ni.Type <> ComputerEventsTreeNodeInfo.VirtualNodeType.Log Then Return

            If e.Column Is colComputerName Then
                ' Each lookup checks ContainsKey first, so a column the module did not return
                ' leaves the cell blank instead of throwing.
                Dim s = If(ni.EventLogInfo.ContainsKey("ComputerName"), ni.EventLogInfo("ComputerName"), Nothing)?.ToString
                If s IsNot Nothing Then e.DisplayText = s
            ElseIf e.Column Is colRecordCount Then
                ' The value goes through ToString before the conversion, whatever type SQLite
                ' returned; 12345 displays as "12,345".
                Dim n = CType(If(ni.EventLogInfo.ContainsKey("RecordCount"), ni.EventLogInfo("RecordCount"), Nothing)?.ToString, Long?)
                If n IsNot Nothing Then e.DisplayText = n.Value.ToString("#,##0")
            ElseIf e.Column Is colFileSizeKB Then
                Dim n = CType(If(ni.EventLogInfo.ContainsKey("FileSize"), ni.EventLogInfo("FileSize"), Nothing), Long?)
                ' Humanizer turns the byte count into a size with a unit, so 1536 bytes shows as
                ' about "1.5 KB".
                If n IsNot Nothing Then e.DisplayText = n.Value.Bytes().ToString("#.#")
            ElseIf e.Column Is colCreationTime Then
                Dim n = CType(If(ni.EventLogInfo.ContainsKey("CreationTime"), ni.EventLogInfo("CreationTime"), Nothing), Date?)
                ' Date.MinValue counts as no value and leaves the cell blank, as it does for the
                ' other two time columns.
                If n IsNot Nothing AndAlso n > Date.MinValue Then e.DisplayText = n.Value.ToString("yyyy-MM-dd HH:mm:ss")
            ElseIf e.Column Is colLastAccessTime Then
                Dim n = CType(If(ni.EventLogInfo.ContainsKey("LastAccessTime"), ni.EventLogInfo("LastAccessTime"), Nothing), Date?)
                If n IsNot Nothing AndAlso n > Date.MinValue Then e.DisplayText = n.Value.ToString("yyyy-MM-dd HH:mm:ss")
            ElseIf e.Column Is colLastWriteTime Then
                Dim n = CType(If(ni.EventLogInfo.ContainsKey("LastWriteTime"), ni.EventLogInfo("LastWriteTime"), Nothing), Date?)
                If n IsNot Nothing AndAlso n > Date.MinValue Then e.DisplayText = n.Value.ToString("yyyy-MM-dd HH:mm:ss")
            ElseIf e.Column Is colOldestRecordNumber Then
                Dim n = CType(If(ni.EventLogInfo.ContainsKey("OldestRecordNumber"), ni.EventLogInfo("OldestRecordNumber"), Nothing), Long?)
                If n IsNot Nothing Then e.DisplayText = n.Value.ToString("#,##0")
            ElseIf e.Column Is colIsLogFull Then
                Dim x = If(ni.EventLogInfo.ContainsKey("IsLogFull"), ni.EventLogInfo("IsLogFull"), Nothing)?.ToString
                If x IsNot Nothing Then e.DisplayText = x
            ElseIf e.Column Is colStatusDescription Then
                Dim x = If(ni.EventLogInfo.ContainsKey("StatusDescription"), ni.EventLogInfo("StatusDescription"), Nothing)?.ToString
                If x IsNot Nothing Then e.DisplayText = x
            End If

        Catch ex As Exception
            ' Outside a debugger a failing cell simply stays blank; under one it shows the
            ' exception message.
            If Debugger.IsAttached Then
                e.DisplayText = ex.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A right click on a row opens the menu matching the node type: the log menu for Log nodes and
    ''' the computer menu for Computer nodes.
    ''' </summary>
    Private Sub TreeList1_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles TreeList1.MouseClick
        Dim hinfo = TreeList1.CalcHitInfo(New Point(e.X, e.Y))
        If hinfo.InRow Then
            Dim node = hinfo.Node
            If node IsNot Nothing AndAlso e.Button = Windows.Forms.MouseButtons.Right Then
                Dim nodeInfo = GetNodeInfo(node)
                If nodeInfo.Type = ComputerEventsTreeNodeInfo.VirtualNodeType.Log Then
                    ShowPopupMenuLog()

                ElseIf nodeInfo.Type = ComputerEventsTreeNodeInfo.VirtualNodeType.Computer Then
                    ShowPopupMenuComputer()

                Else
                    If node.Expanded Then node.Expand()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Prepares the same EVT query options as OpenLogViewer but runs no query. It opens the form
    ''' first and then hands over to the form's custom query dialog. A blank name or "(local)" in
    ''' any casing is treated as the local machine.
    ''' </summary>
    Public Sub OpenCustomQuery(logName As String, computerName As String)
        WorkingIndicator.Current.StartAnimation(Me.ParentForm)

        Dim computerParam = ""
        Dim vw = New frmEventLogView()
        vw.DefaultDashboardName = "DefaultDashboard"

        If String.IsNullOrWhiteSpace(computerName) OrElse computerName.ToLower() = "(local)" Then
            vw.Text = $"{logName} [local]"
        Else
            vw.Text = $"{logName} [{computerName}]"
            computerParam = " -Computers:""" & computerName.ToEscapedCSharpLiteral(False) & """"
        End If
        vw.QueryOptions.InputType = "EVT"
        vw.QueryOptions.DataSourcePath = logName
        vw.QueryOptions.DataSourceOptions = computerParam
        vw.QueryOptions.Limit = MyAppSettings.Options.DefaultLimit
        vw.LogName = logName

        GlobalAppProperties.MyAppForms.OpenForm(vw, False, False)

        vw.OpenCustomQuery()

    End Sub

    ''' <summary>
    ''' Only nodes with HasChildren react. Right on a computer node that has not been loaded
    ''' triggers BeforeExpand, which loads its logs, and Handled suppresses the tree's default key
    ''' handling.
    ''' </summary>
    Private Sub treeList1_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles TreeList1.KeyDown
        Dim currentNode = TreeList1.FocusedNode
        If currentNode IsNot Nothing AndAlso currentNode.HasChildren Then
            If e.KeyData = Keys.Left AndAlso currentNode.Expanded Then
                currentNode.Expanded = False
                e.Handled = True
            ElseIf e.KeyData = Keys.Right AndAlso Not currentNode.Expanded Then
                currentNode.Expanded = True
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the editor button tagged "ShowPopup" does anything; it opens the log context menu.
    ''' </summary>
    Protected Overridable Sub repEditorFile_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles repEditorFile.ButtonClick
        Try

            Dim cmd = CStr(e.Button.Tag)
            If cmd = "ShowPopup" Then
                ShowPopupMenuLog()

            End If
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub


    Private Sub btnPlaceholderCommand_Click(sender As Object, e As EventArgs)
        Try
            ProcessPlaceholderButtonCommand()

        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try

    End Sub

#Region "Menu Commands Log"

    ''' <summary>
    ''' ImportMenuItemsFromEnum builds the menu from these members and their attributes. The click
    ''' handler maps an item back by parsing its member name, so renaming a member changes the
    ''' command text.
    ''' </summary>
    Public Enum MenuCommandsLog
        <MenuItemAttribute(Caption:="Show the latest records in a data grid", ImageKey:="grid")>
        OpenInGrid
        <MenuItemAttribute(Caption:="Load the latest records into the default dashboard", ImageKey:="dashboard")>
        OpenDashboard
        <MenuItemAttribute(Caption:="Open custom query for selected event log", ImageKey:="Scripts")>
        CustomQuery
    End Enum

    Protected Overridable Function GetPopupMenuLog() As DXPopupMenu
        Dim popupMenu1 = New DXPopupMenu(Me)
        ContextMenuHelpers.ImportMenuItemsFromEnum(popupMenu1, GetType(MenuCommandsLog), False)

        ' The item text must begin with the enum's full type name, and the part after the last dot
        ' is parsed as the member. For example "...MenuCommandsLog.OpenDashboard" gives
        ' OpenDashboard. Items without that prefix are ignored.
        AddHandler popupMenu1.ItemClick, Sub(sender, e)
                                             Dim s = If(String.IsNullOrEmpty(e.Item.Tag?.ToString()), e.Item.Caption, e.Item.Tag.ToString())
                                             If Not s.StartsWith(GetType(MenuCommandsLog).FullName) Then Exit Sub

                                             s = s.Substring(s.LastIndexOf(".") + 1)
                                             ExecuteMenuLogCommand(CType(System.Enum.Parse(GetType(MenuCommandsLog), s), MenuCommandsLog))
                                         End Sub
        Return popupMenu1
    End Function

#End Region

#Region "Menu Commands Computer"

    ''' <summary>
    ''' Only Delete exists; it is resolved the same way as the log menu items.
    ''' </summary>
    Public Enum MenuCommandsComputer
        <MenuItemAttribute(Caption:="Delete from the list", ImageKey:="delete")>
        Delete
    End Enum

    Protected Overridable Function GetPopupMenuComputer() As DXPopupMenu
        Dim popupMenu1 = New DXPopupMenu(Me)
        ContextMenuHelpers.ImportMenuItemsFromEnum(popupMenu1, GetType(MenuCommandsComputer), False)

        AddHandler popupMenu1.ItemClick, Sub(sender, e)
                                             Dim s = If(String.IsNullOrEmpty(e.Item.Tag?.ToString()), e.Item.Caption, e.Item.Tag.ToString())
                                             If Not s.StartsWith(GetType(MenuCommandsComputer).FullName) Then Exit Sub

                                             s = s.Substring(s.LastIndexOf(".") + 1)
                                             ExecuteMenuComputerCommand(CType(System.Enum.Parse(GetType(MenuCommandsComputer), s), MenuCommandsComputer))
                                         End Sub

        Return popupMenu1
    End Function

#End Region

    ''' <summary>
    ''' Opens at the current mouse position, converted to this control's coordinates.
    ''' </summary>
    Public Sub ShowPopupMenuComputer()
        Dim menu = GetPopupMenuComputer()
        If menu Is Nothing Then Exit Sub
        menu.ShowPopup(Me, PointToClient(MousePosition))
    End Sub

    Public Sub ShowPopupMenuLog()
        Dim menu = GetPopupMenuLog()
        If menu Is Nothing Then Exit Sub
        menu.ShowPopup(Me, PointToClient(MousePosition))
    End Sub


    ''' <summary>
    ''' Works on the focused node, which must be a Computer node. Delete removes the node and every
    ''' Computers entry equal to its name, ignoring case and surrounding spaces, so the computer
    ''' stays gone after a refresh or a workspace save.
    ''' </summary>
    Private Sub ExecuteMenuComputerCommand(cmd As MenuCommandsComputer)
        Try
            Dim nodeInfo = GetNodeInfo(TreeList1.FocusedNode)
            If nodeInfo.Type <> ComputerEventsTreeNodeInfo.VirtualNodeType.Computer Then Throw New NotImplementedException()

            Select Case cmd
                Case MenuCommandsComputer.Delete
                    TreeList1.DeleteNode(TreeList1.FocusedNode)
                    Me.Computers.RemoveAll(Function(x) x.Trim().Equals(nodeInfo.Name.Trim(), StringComparison.OrdinalIgnoreCase))
                Case Else
                    Throw New NotImplementedException()
            End Select

        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Public Overridable Sub ProcessPlaceholderButtonCommand()
        Throw New NotImplementedException()
    End Sub

    Protected Overridable Sub GoToMyComputer()

    End Sub

    Protected Overridable Sub GoToHome()

    End Sub

    ''' <summary>
    ''' Scans the whole tree and returns the first node whose Tag equals the given value. Group tags
    ''' are backslash-terminated paths, so they are looked up exactly.
    ''' </summary>
    Private Function FindNodeByTag(Tag As Object) As TreeListNode
        Return TreeList1.FindNode(Function(tnode)
                                      If tnode Is Nothing Then Return False
                                      If tnode.Tag = Tag Then Return True

                                      Return False
                                  End Function)
    End Function

    ''' <summary>
    ''' Walks up the parent chain to the root, which is the computer node; Nothing in gives Nothing
    ''' out.
    ''' </summary>
    Private Function FindTopParentNode(node As TreeListNode) As TreeListNode
        Dim currentNode = node
        Do Until currentNode Is Nothing
            If currentNode.ParentNode Is Nothing Then Return currentNode

            currentNode = currentNode.ParentNode
        Loop

        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the tree from Computers through LoadData. Every loaded log node is discarded and
    ''' reloads on its next expansion.
    ''' </summary>
    Protected Overridable Sub RefreshData()
        Dim refreshNodePath As New List(Of ComputerEventsTreeNodeInfo)()
        Dim nodeInfo As ComputerEventsTreeNodeInfo
        Dim lastSelectedNode = TreeList1.FocusedNode?.ParentNode
        While lastSelectedNode IsNot Nothing
            nodeInfo = GetNodeInfo(lastSelectedNode)
            refreshNodePath.Add(nodeInfo)
            lastSelectedNode = lastSelectedNode.ParentNode
        End While

        refreshNodePath.Reverse()

        LoadData()
    End Sub

    ''' <summary>
    ''' Maps Computer, Log and Group nodes to image indexes 0, 1 and 2. Nothing or any other type
    ''' returns -1, meaning no image.
    ''' </summary>
    Protected Overridable Function GetImageIndex(nodeType As ComputerEventsTreeNodeInfo) As Integer
        If nodeType Is Nothing Then
            Return -1
        ElseIf nodeType.Type = ComputerEventsTreeNodeInfo.VirtualNodeType.Computer Then
            Return 0
        ElseIf nodeType.Type = ComputerEventsTreeNodeInfo.VirtualNodeType.Log Then
            Return 1
        ElseIf nodeType.Type = ComputerEventsTreeNodeInfo.VirtualNodeType.Group Then
            Return 2
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' The selected image is the normal image; override this to differ.
    ''' </summary>
    Protected Overridable Function GetSelectedImageIndex(nodeType As ComputerEventsTreeNodeInfo) As Integer
        Return GetImageIndex(nodeType)
    End Function

    ''' <summary>
    ''' When checkboxes are shown, a node's selection follows its check state.
    ''' </summary>
    Private Sub TreeList1_AfterCheckNode(sender As Object, e As NodeEventArgs) Handles TreeList1.AfterCheckNode
        Try
            e.Node.Selected = e.Node.CheckState = CheckState.Checked
        Catch ex As Exception
            If Debugger.IsAttached Then GlobalProperties.ExceptionHandler.HandleDebugException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the command as a task on the UI scheduler, so command code that touches controls stays
    ''' on the UI thread. The Await brings its exceptions back to these handlers. Check items go to
    ''' RibbonButtonCheckStateChanged and buttons go to ExecuteCommand.
    ''' </summary>
    Private Async Sub RibbonControl1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles RibbonControl1.ItemClick
        Try
            Dim scheduler = TaskScheduler.FromCurrentSynchronizationContext()
            Dim command = If(String.IsNullOrEmpty(e.Item.Tag?.ToString()), e.Item.Caption, e.Item.Tag.ToString())
            Await Task.Factory.StartNew(
                Sub()
                    If TypeOf e.Item Is DevExpress.XtraBars.BarCheckItem Then
                        RibbonButtonCheckStateChanged(command, CType(e.Item, DevExpress.XtraBars.BarCheckItem).Checked)
                    ElseIf TypeOf e.Item Is DevExpress.XtraBars.BarButtonItem Then
                        ExecuteCommand(command)
                    End If
                End Sub,
                System.Threading.CancellationToken.None,
                TaskCreationOptions.None,
                scheduler)

        Catch ex As Reflection.TargetInvocationException
            ' An invocation wrapper is unwrapped so the reported error is the real one.
            GlobalProperties.ExceptionHandler.HandleAppException(ex.InnerException)

        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Reacts only to a left double-click on a leaf. Log leaves, including "(all logs)", open in
    ''' the grid viewer, using the computer info stored as the node's parent.
    ''' </summary>
    Private Async Sub TreeList1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles TreeList1.MouseDoubleClick
        Try
            Dim hinfo = TreeList1.CalcHitInfo(New Point(e.X, e.Y))
            If hinfo.InRow Then
                Dim node = hinfo.Node
                If node IsNot Nothing AndAlso Not node.HasChildren AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
                    Dim nodeInfo = GetNodeInfo(node)
                    If nodeInfo.Type = ComputerEventsTreeNodeInfo.VirtualNodeType.Log Then
                        Await OpenLogViewer(nodeInfo.Name, nodeInfo?.Parent?.Name)
                        Exit Sub
                    ElseIf node.Expanded Then
                        node.Expand()
                    End If
                End If
            End If
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the query before showing the form, so the form appears with data. Example: "System" on
    ''' "srv1" gives the title "System [srv1]" and the options ` -Computers:"srv1"`, with the row
    ''' limit taken from DefaultLimit.
    ''' </summary>
    Public Async Function OpenLogViewer(logName As String, computerName As String) As Task
        WorkingIndicator.Current.StartAnimation(Me.ParentForm)

        Dim computerParam = ""
        Dim vw = New frmEventLogView()
        vw.DefaultDashboardName = "DefaultDashboard"

        If String.IsNullOrWhiteSpace(computerName) OrElse computerName.ToLower() = "(local)" Then
            vw.Text = $"{logName} [local]"
        Else
            vw.Text = $"{logName} [{computerName}]"
            computerParam = " -Computers:""" & computerName.ToEscapedCSharpLiteral(False) & """"
        End If
        vw.QueryOptions.InputType = "EVT"
        vw.QueryOptions.DataSourcePath = logName
        vw.QueryOptions.DataSourceOptions = computerParam
        vw.QueryOptions.Limit = MyAppSettings.Options.DefaultLimit
        vw.LogName = logName

        Await vw.ExecuteQuery(vw.QueryOptions.GetQuery())
        GlobalAppProperties.MyAppForms.OpenForm(vw, False, False)
    End Function

#Region "Dashboard View"
    ''' <summary>
    ''' Queries the log on a thread-pool thread, up to DefaultDashboardLimit rows. It then opens the
    ''' DefaultDashboard.EventLogObserver layout from the user documents folder and binds it to the
    ''' rows. The animation stops in Finally even when the query or file load fails.
    ''' </summary>
    Public Async Function OpenDashboardViewer(logName As String, computerName As String) As Task
        Try
            WorkingIndicator.Current.StartAnimation(Me.ParentForm)

            Dim computerParam = ""
            ' Only "(local)", ignoring case, omits the computer option. A Nothing computerName
            ' would throw here.
            If Not computerName.Equals("(local)", StringComparison.OrdinalIgnoreCase) Then computerParam = " -Computers:""" & computerName.ToEscapedCSharpLiteral(False) & """"

            Dim dt = New DataSet
            Await Task.Run(
                Sub()
                    Using cnn As New SQLite.SQLiteConnection($"Data Source=:memory:;Version=3;New=True;")
                        Dim query = $"CREATE VIRTUAL TABLE temp.evtlogEntries USING ParsingModule('{logName}', '-i:EVT {computerParam}'); SELECT * FROM evtlogEntries LIMIT {MyAppSettings.Options.DefaultDashboardLimit};"
                        Dim da As New SQLite.SQLiteDataAdapter(query, cnn)
                        da.Fill(dt)
                    End Using
                End Sub)

            Dim dashboardViewer = New frmDashboardView()
            ' "none" is the only value that leaves the computer name out of the dashboard title.
            If computerName = "none" Then
                dashboardViewer.Text = $"{logName} Dashboard"
            Else
                dashboardViewer.Text = $"{logName} Dashboard [{computerName}]"
            End If

            Dim xmlDashboardPath = System.IO.Path.Combine(CommonServiceProviders.AppContext.UserDocsFolder, "DefaultDashboard.EventLogObserver")
            dashboardViewer.OpenFile(xmlDashboardPath)
            dashboardViewer.ucDashboardViewerEx.SetDataSet(dt)
            GlobalAppProperties.MyAppForms.OpenForm(dashboardViewer, False, False)
        Finally
            WorkingIndicator.Current.StopAnimation()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Requires a focused Log node. The computer comes from the root ancestor, which is the same
    ''' computer node that LoadNode records as the log's parent.
    ''' </summary>
    Private Async Sub ExecuteMenuLogCommand(cmd As MenuCommandsLog)
        Try
            Dim nodeInfo = GetNodeInfo(Me.TreeList1.FocusedNode)
            If nodeInfo.Type <> ComputerEventsTreeNodeInfo.VirtualNodeType.Log Then Throw New NotImplementedException()

            Dim strComputer = GetNodeInfo(FindTopParentNode(Me.TreeList1.FocusedNode)).Name
            Select Case cmd
                Case MenuCommandsLog.OpenInGrid
                    ' Open a logfile in data grid.
                    Await OpenLogViewer(nodeInfo.Name, strComputer)

                Case MenuCommandsLog.OpenDashboard
                    Await OpenDashboardViewer(nodeInfo.Name, strComputer)

                Case MenuCommandsLog.CustomQuery
                    'Open custom query dialog
                    OpenCustomQuery(nodeInfo.Name, strComputer)

                Case Else
                    Throw New NotImplementedException()
            End Select

        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

End Class
End Namespace
