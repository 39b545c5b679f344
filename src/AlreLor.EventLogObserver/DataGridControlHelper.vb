' Wraps a DevExpress GridControl and its main GridView with the application's grid behaviour:
' default view options, a read-only or editable mode, layout save and restore, clipboard copy,
' export, pivot windows and colored row marks. The constructor stores the control and calls Init,
' and every view the control registers later, such as a detail view, goes through RegisterView,
' which applies options, edit mode, event handlers and column sizing in that order. Toolbar,
' header-menu and context-menu clicks all funnel into ExecuteCommand or OnMenuClick, which act on
' ActiveView, the focused view. Marks live per view in m_BookmarkRowColors and are read back by
' the row-style, indicator and scroll-annotation handlers.
Imports System.ComponentModel
Imports DevExpress
Imports DevExpress.Data.Filtering
Imports DevExpress.Export
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraPrinting
Imports System.Text
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Menu
Imports DevExpress.XtraGrid.Views.Grid
Imports AlreLor.AlreLorApplication
Imports AlreLor.WinForms
Imports AlreLor.WinForms.Misc
Imports ServiceProviders
Imports AlreLor
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraEditors
Imports System.IO
Imports DevExpress.XtraGrid.Views.Base
Imports AlreLor.PropertyWindowHelper
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraEditors.Annotations
Imports DevExpress.XtraEditors.Repository
Imports AlreLor.Utilities
Imports AlreLor.Extensions

Public Class DataGridControlHelper
    Implements IDisposable

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below, for view registration and focus change,
    ''' attach to whatever control is assigned; Dispose sets it to Nothing to detach them.
    ''' </summary>
    Public WithEvents GridControl As GridControl
    ''' <summary>
    ''' The main view taken from grid.MainView; its Handles clauses raise GridLayoutChanged on
    ''' column moves and grouping. Detail views are reached only through ActiveView and get their
    ''' handlers from RegisterViewEventHandlers.
    ''' </summary>
    Public WithEvents GridView As GridView
    ''' <summary>
    ''' bClearLayout is True only when ClearLayout raises it; column moves, grouping, new formula
    ''' columns and conditional formatting raise it with False.
    ''' </summary>
    Public Event GridLayoutChanged(sender As Object, bClearLayout As Boolean)
    ''' <summary>
    ''' Carries the view whose state the toolbar should reflect; raised on focus change and after
    ''' ExecuteToolbarCommand.
    ''' </summary>
    Public Event UpdateToolbarCommands(sender As Object)

    ''' <summary>
    ''' Maps each view to its marks: a color to a set of data source row indices, so a mark stays on
    ''' the same record after sorting or filtering. Color.Transparent holds plain bookmarks, drawn
    ''' as an icon in the row indicator; every other color paints the row background and a scrollbar
    ''' annotation.
    ''' </summary>
    Public m_BookmarkRowColors As New Dictionary(Of GridView, Dictionary(Of Color, HashSet(Of Integer))) 'List of selected rows to be highlighted

    ''' <summary>
    ''' Payload stored in the Tag of each custom column-header menu item, so OnMenuClick knows which
    ''' column and which action a click belongs to.
    ''' </summary>
    Private Class MenuInfo
        ''' <summary>
        ''' Only the first five values are numbered explicitly; the rest continue from 6 in
        ''' declaration order.
        ''' </summary>
        Enum MenuCommands
            ColumnFixedNone = 1
            ColumnFixedLeft = 2
            ColumnFixedRight = 3
            GridShowFooter = 4
            GridShowGroupFooter = 5
            SelectColumn
            MergeCells
            ColumnProperties
            GridProperties
            FormatCells
            SaveAs
        End Enum

        Public cmd As MenuCommands
        Public Column As GridColumn

        Public Sub New(ByVal column As GridColumn, ByVal style As MenuCommands)
            Me.Column = column
            cmd = style
        End Sub
    End Class

    ''' <summary>
    ''' Takes the view from grid.MainView, so the control must already have its main view set; Init
    ''' then wires handlers and applies the current read-only state.
    ''' </summary>
    Public Sub New(grid As GridControl)
        Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(DataGridControl))
        GridControl = grid
        GridView = grid.MainView
        Init()
        ' Reading frmFilterHistory creates the helper-owned history form if none was assigned, so
        ' the form starts hidden and is placed manually near the bottom-right corner of the
        ' primary screen.
        frmFilterHistory.Visible = False
        frmFilterHistory.StartPosition = FormStartPosition.Manual
        ' Leaves a 50-pixel margin from the working area's right and bottom edges; with a
        ' 1920x1040 working area and a 300x400 form the location is (1570, 590).
        frmFilterHistory.Location = New Point(Screen.PrimaryScreen.WorkingArea.Width - frmFilterHistory.Width - 50, _
                                              Screen.PrimaryScreen.WorkingArea.Height - frmFilterHistory.Height - 50)

    End Sub

    ''' <summary>
    ''' Name of the column the properties window was showing when a new data source was set; the
    ''' GridLayout setter looks it up by name to show that column again once the layout is restored.
    ''' </summary>
    Private m_tmpSelectdGridColumNameForPropertiesWindow As String = ""

    ''' <summary>
    ''' Extensions offered by the share wizard, each exported once to a temporary file; Save picks
    ''' the exporter from the extension, so "txt" takes its final text branch.
    ''' </summary>
    Private Shared _SupportedExportFormatsOfDataGrid As String() =
        New String() {"xlsx", "txt", "xls", "csv", "pdf", "rtf", "docx", "html", "mht"}

    Public Shared ReadOnly Property SupportedExportFormatsOfDataGrid As String()
        Get
            Return _SupportedExportFormatsOfDataGrid
        End Get
    End Property

    ''' <summary>
    ''' The focused view, which may be a detail view rather than GridView, so most commands and
    ''' properties below act on whichever view the user last focused. The getter tolerates a missing
    ''' control through the null-conditional; the setter needs the control.
    ''' </summary>
    Public Property ActiveView As GridView
        Get
            Return GridControl?.FocusedView
        End Get
        Set(value As GridView)
            GridControl.FocusedView = value
        End Set
    End Property

    ''' <summary>
    ''' A form created on first read is owned by this helper and disposed with it; a form assigned
    ''' through the setter is never disposed here. Handlers attached in RegisterViewEventHandlers
    ''' point at whichever form was current when they were attached.
    ''' </summary>
    Public Property frmFilterHistory As frmGridFiltersHistory
        Get
            If m_frmFilterHistory Is Nothing Then
                m_frmFilterHistory = New frmGridFiltersHistory
                m_OwnsFilterHistory = True
            End If
            Return m_frmFilterHistory
        End Get
        Set(value As frmGridFiltersHistory)
            m_frmFilterHistory = value
            m_OwnsFilterHistory = False
        End Set
    End Property

    'get list of row colors by color ex for selectors (black, red, green, yellow), RowNUmbers ex 743, 325, 1743, 1453
    Public ReadOnly Property BookmarkRowColors As Dictionary(Of Color, HashSet(Of Integer))
        Get
            ' Creates the per-view dictionary on first use, so callers never receive Nothing; a
            ' focused view is required because ActiveView is the dictionary key.
            If Not m_BookmarkRowColors.ContainsKey(ActiveView) Then
                m_BookmarkRowColors(ActiveView) = New Dictionary(Of Color, HashSet(Of Integer))
            End If
            Return m_BookmarkRowColors(ActiveView)
        End Get
    End Property

    Public Property CopyWithHeaders As Boolean
        Get
            ' Only DefaultBoolean.True reads as True here; Default and False both read as False.
            Return ActiveView.OptionsClipboard.CopyColumnHeaders = DefaultBoolean.True
        End Get
        Set(value As Boolean)
            ActiveView.OptionsClipboard.CopyColumnHeaders = If(value, DefaultBoolean.True, DefaultBoolean.False)
        End Set
    End Property

    Public Property CopyFormatted As Boolean
        Get
            Return ActiveView.OptionsClipboard.ClipboardMode = ClipboardMode.Formatted
        End Get
        Set(value As Boolean)
            ActiveView.OptionsClipboard.ClipboardMode = If(value, ClipboardMode.Formatted, ClipboardMode.PlainText)
        End Set
    End Property

    Public Property SaveSelectionOnly As Boolean
        Get
            ' Selected-rows-only printing and exporting share this one view option, so the toolbar
            ' toggle affects both.
            Return ActiveView.OptionsPrint.PrintSelectedRowsOnly
        End Get
        Set(value As Boolean)
            ActiveView.OptionsPrint.PrintSelectedRowsOnly = value
        End Set
    End Property

    Public Property ShowScrollBarsAnnotations As Boolean
        Get
            ' Reports only the custom-annotation flag, while the setter switches errors, focused
            ' row and selected rows together with it.
            Return ActiveView.OptionsScrollAnnotations.ShowCustomAnnotations = DefaultBoolean.True
        End Get
        Set(value As Boolean)
            If value Then
                ActiveView.OptionsScrollAnnotations.ShowCustomAnnotations = DefaultBoolean.True
                ActiveView.OptionsScrollAnnotations.ShowErrors = DefaultBoolean.True
                ActiveView.OptionsScrollAnnotations.ShowFocusedRow = DefaultBoolean.True
                ActiveView.OptionsScrollAnnotations.ShowSelectedRows = DefaultBoolean.True
            Else
                ActiveView.OptionsScrollAnnotations.ShowCustomAnnotations = DefaultBoolean.False
                ActiveView.OptionsScrollAnnotations.ShowErrors = DefaultBoolean.False
                ActiveView.OptionsScrollAnnotations.ShowFocusedRow = DefaultBoolean.False
                ActiveView.OptionsScrollAnnotations.ShowSelectedRows = DefaultBoolean.False
            End If
        End Set
    End Property


    ''' <summary>
    ''' Path of the last export, offered as the default by SaveAs; the share and e-mail commands put
    ''' it back after their temporary exports overwrite it.
    ''' </summary>
    Private m_SavedFileName As String = Nothing

    Public Property Caption As String
        Get
            ' Used to build default export file names and pivot window titles.
            Return ActiveView.ViewCaption
        End Get
        Set(value As String)
            ActiveView.ViewCaption = value
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property GridLayout As String
        Get
            ' Stamps the application name and version and turns on storing of appearance, format
            ' rules and all options, so the Base64 string carries the full view setup; new data
            ' columns are added and stale ones kept when such a string is restored.
            ActiveView.OptionsLayout.LayoutVersion = GlobalProperties.AppContext.ApplicationNameAndVersion
            ActiveView.OptionsLayout.StoreAppearance = True
            ActiveView.OptionsLayout.StoreFormatRules = True
            ActiveView.OptionsLayout.StoreAllOptions = True
            ActiveView.OptionsLayout.Columns.StoreAppearance = True
            ActiveView.OptionsLayout.Columns.StoreAllOptions = True
            ActiveView.OptionsLayout.Columns.AddNewColumns = True
            ActiveView.OptionsLayout.Columns.RemoveOldColumns = False
            Dim ms = New IO.MemoryStream()
            ActiveView.SaveLayoutToStream(ms)
            ' Base64 makes the binary layout storable as a plain string setting; the setter
            ' reverses it with Convert.FromBase64String.
            Dim s As String = Convert.ToBase64String(ms.ToArray)
            Return s
        End Get
        Set(value As String)
            Try
                ' An empty string means no saved layout: the view just rebuilds its columns from
                ' the data source and skips all reconciliation below.
                If value = "" Then
                    ActiveView.PopulateColumns()
                Else
                    ActiveView.OptionsLayout.LayoutVersion = GlobalProperties.AppContext.ApplicationNameAndVersion
                    ActiveView.OptionsLayout.StoreAppearance = True
                    ActiveView.OptionsLayout.StoreFormatRules = True
                    ActiveView.OptionsLayout.StoreAllOptions = True
                    ActiveView.OptionsLayout.Columns.StoreAppearance = True
                    ActiveView.OptionsLayout.Columns.StoreAllOptions = True
                    ActiveView.OptionsLayout.Columns.AddNewColumns = True
                    ActiveView.OptionsLayout.Columns.RemoveOldColumns = False

                    Dim ms = New System.IO.MemoryStream(Convert.FromBase64String(value))
                    ms.Seek(0, SeekOrigin.Begin)
                    ' Restoring can replace many columns and options; the steps after it reconcile
                    ' the column set with the current data source.
                    ActiveView.RestoreLayoutFromStream(ms)

                    ' The restored layout stores all options, so it can switch these menu items
                    ' off; they are turned back on after every restore.
                    ActiveView.OptionsMenu.ShowConditionalFormattingItem = True
                    ActiveView.OptionsMenu.ShowGroupSummaryEditorItem = True

                    ' Item properties of the bound list, for a DataTable its columns; they decide
                    ' which data fields should exist as columns.
                    Dim listProperties As PropertyDescriptorCollection = ListBindingHelper.GetListItemProperties(Me.GridControl.DataSource)

                    ' Adds a bound column for every data field the saved layout does not know,
                    ' e.g. a field C added to the query after the layout was saved.
                    For i As Integer = 0 To listProperties.Count - 1
                        If Me.ActiveView.Columns.ColumnByFieldName(listProperties(i).Name) Is Nothing Then
                            Dim n = Me.ActiveView.Columns.AddField(listProperties(i).Name)
                            n.UnboundType = DevExpress.Data.UnboundColumnType.Bound
                        End If
                    Next

                    Dim fieldsAdded As Integer = 0
                    ' Columns whose field name the data source no longer has. Bound ones are
                    ' removed; unbound ones, such as formula columns, survive because they need no
                    ' data field. With fields A, B, C and a layout holding A, B, D and an unbound
                    ' "Formula column 1", D is removed and the formula column kept.
                    Dim listOfcolumnsToRemove = (From c As GridColumn In Me.ActiveView.Columns Where listProperties(c.FieldName) Is Nothing).ToList()

                    listOfcolumnsToRemove.ForEach(Sub(c)
                                                      If c.UnboundType = DevExpress.Data.UnboundColumnType.Bound Then
                                                          ActiveView.Columns.Remove(c)
                                                      Else
                                                          fieldsAdded += 1
                                                      End If
                                                  End Sub)
                    listOfcolumnsToRemove.Clear()

                    ' Fires whenever some column is not visible, e.g. 6 columns with 5 shown; the
                    ' alert's click callback opens the Column Chooser.
                    If ActiveView.VisibleColumns.Count < ActiveView.Columns.Count Then
                        ServiceProviders.Instance.GetProvider(Of Services.UI.IAlertNotfications)().ShowAlertInformationInfo("There are hidden fields after restoring layout. You can simply clear layout to reload all data fields or click here to open Column Chooser to arrange columns manually.", 4, Sub()
                                                                                                                                                                                                                             ActiveView.ShowCustomization()
                                                                                                                                                                                                                         End Sub)
                    End If

                    ' Failures here are reported as debug exceptions only, so failing to reselect
                    ' the column never aborts the rest of the restore.
                    Try

                        'do not pass object to propertygrid if it is grid column because it will erase truncate column collection back tp only visible columns LOL
                        If GlobalProperties.AppForms?.PropertiesWindowVisible AndAlso Not String.IsNullOrEmpty(m_tmpSelectdGridColumNameForPropertiesWindow) AndAlso Me.ActiveView.Columns.ColumnByName(m_tmpSelectdGridColumNameForPropertiesWindow) IsNot Nothing _
                        AndAlso GlobalProperties.AppForms IsNot Nothing Then
                            GlobalProperties.AppForms.PropertiesObject = Me.ActiveView.Columns.ColumnByName(m_tmpSelectdGridColumNameForPropertiesWindow)
                        End If
                    Catch ex As Exception
                        GlobalProperties.ExceptionHandler.HandleDebugException(ex)
                    End Try



                End If
            Catch ex As Exception
                ' Any failure while restoring is reported through the debug handler and not
                ' rethrown, so a damaged layout string leaves the view in whatever state the
                ' restore had reached.
                GlobalProperties.ExceptionHandler.HandleDebugException(ex)
            End Try
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public WriteOnly Property DataSource As Object
        Set(value As Object)


            ' Captures the column shown in the properties window before rebinding, because the
            ' GridLayout setter looks it up by name afterwards; DataSource has to be set before
            ' GridLayout for that to take effect.
            m_tmpSelectdGridColumNameForPropertiesWindow = Nothing

            If TypeOf (GlobalProperties.AppForms?.PropertiesObject) Is GridColumn Then
                m_tmpSelectdGridColumNameForPropertiesWindow = DirectCast(GlobalProperties.AppForms?.PropertiesObject, GridColumn).Name
            End If
            ' A DataTable rebinding re-runs RegisterView on the main view, resetting its options
            ' to the defaults and to the current edit mode.
            If TypeOf value Is DataTable Then
                Dim dt As DataTable = CType(value, DataTable)
                GridControl.DataSource = dt
                RegisterView(GridView)
            ElseIf TypeOf value Is DataSet Then
                Dim ds As DataSet = CType(value, DataSet)
                GridControl.DataSource = ds
                GridControl.DataMember = ""
                ActiveView.ExpandMasterRow(0)
            Else
                GridControl.DataSource = value
            End If

            ' Every pivot window opened from this grid, hidden ones included, reloads from the new
            ' source so none keeps showing the previous data.
            If m_PivotGrids IsNot Nothing Then
                For Each Pivotgrid In m_PivotGrids
                    Pivotgrid.LoadData(GridControl.DataSource)
                Next
            End If
        End Set
    End Property

    Protected ReadOnly Property ParentDataSetGridView() As ucDatasetGridView
        Get
            ' Walks exactly three parents up from the grid control; any other nesting, or a
            ' different control type, yields Nothing.
            Return TryCast(GridControl.Parent?.Parent?.Parent, ucDatasetGridView)
        End Get
    End Property

    Public Property [ReadOnly] As Boolean
        Get
            Return m_ReadOnly
        End Get
        Set(value As Boolean)
            m_ReadOnly = value
            SetEditMode(ActiveView, Not m_ReadOnly)
        End Set
    End Property

    ''' <summary>
    ''' Starts True, so every grid opens non-editable until the EditMode command flips it.
    ''' </summary>
    Private m_ReadOnly As Boolean = True


    ''' <summary>
    ''' Handlers are attached first, then the current edit mode is applied to the focused view; a
    ''' failure is reported through the application handler and not rethrown, leaving the helper
    ''' constructed.
    ''' </summary>
    Private Sub Init()
        Try
            RegisterViewEventHandlers(GridView)
            SetEditMode(ActiveView, Not m_ReadOnly)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub GridView1_KeyDown(sender As Object, e As KeyEventArgs)
        ' Ctrl+C is marked handled while the trial is expired, so the view's own copy does not
        ' run.
        If e.Control AndAlso e.KeyValue = Keys.C Then
            If GlobalProperties.AppContext.Extensions?.IsTrialExpired Then
                e.Handled = True
                Exit Sub
            End If
        ElseIf e.Modifiers = Keys.None AndAlso e.KeyValue = Keys.F3 OrElse e.Control And e.KeyValue = Keys.F Then
            Dim view As GridView = CType(sender, GridView)
            e.Handled = True
            view.ShowFindPanel()
        End If
    End Sub

    Private Sub GridView1_DoubleClick(sender As Object, e As EventArgs)
        Dim mouseArgs As DXMouseEventArgs = TryCast(e, DXMouseEventArgs)
        ' Only left-button double clicks count; the cursor's screen position is converted to grid
        ' client coordinates because the hit test in DoRowDoubleClick works on client points.
        If mouseArgs IsNot Nothing AndAlso mouseArgs.Button = MouseButtons.Left Then
            Dim srcView As GridView = CType(sender, GridView)
            Dim pt As Point = srcView.GridControl.PointToClient(Control.MousePosition)
            DoRowDoubleClick(srcView, pt)
        End If
    End Sub

    Public Property DoubleClickCommandString As String = ""
    Private m_bRunDoubleClickCommand As Boolean = False
    Private m_dontAskForHyperlinkOpen As Boolean = False

    Private Sub GridView1_PopupMenuShowing(sender As Object, e As DevExpress.XtraGrid.Views.Grid.PopupMenuShowingEventArgs)
        Dim view As GridView = CType(sender, GridView)
        ' Only column header menus get extra items. A menu that already holds an item captioned
        ' "Not Fixed" only gets a separator before it, so the custom items below are never added
        ' twice.
        If e.MenuType = GridMenuType.Column Then
            Dim Menu As GridViewColumnMenu = TryCast(e.Menu, GridViewColumnMenu)
            If Menu.Column IsNot Nothing Then

                Dim b As Boolean = True
                For i = 0 To Menu.Items.Count - 1
                    If Menu.Items(i).Caption = "Not Fixed" Then
                        Menu.Items(i).BeginGroup = True
                        b = False
                        Exit For
                    End If
                Next
                If b Then

                    ' The three fixing items are check items built by CreateMenuCheckItem, which
                    ' checks the one matching the column's current Fixed value.
                    Dim c As DXMenuItem = CreateMenuCheckItem("Not Fixed", Menu.Column, MenuInfo.MenuCommands.ColumnFixedNone, Nothing)
                    c.BeginGroup = True
                    Menu.Items.Add(c)
                    Menu.Items.Add(CreateMenuCheckItem("Fixed Left", Menu.Column, MenuInfo.MenuCommands.ColumnFixedLeft, Nothing))
                    Menu.Items.Add(CreateMenuCheckItem("Fixed Right", Menu.Column, MenuInfo.MenuCommands.ColumnFixedRight, Nothing))

                    Dim i As DXMenuItem = CreateMenuItem("Show/Hide Footer", Menu.Column, MenuInfo.MenuCommands.GridShowFooter, Nothing)
                    i.BeginGroup = True
                    Menu.Items.Add(i)

                    i = CreateMenuItem("Show/Hide Group Footer", Menu.Column, MenuInfo.MenuCommands.GridShowGroupFooter, Nothing)
                    Menu.Items.Add(i)

                    i = CreateMenuItem("Save View As...", Menu.Column, MenuInfo.MenuCommands.SaveAs, GlobalProperties.GlobalImages.GetImage16x16("SaveAs"))
                    i.BeginGroup = True
                    Menu.Items.Add(i)


                    i = CreateMenuItem("Select Column", Menu.Column, MenuInfo.MenuCommands.SelectColumn, GlobalProperties.GlobalImages.GetImage16x16("SelectTableColumn"))
                    i.BeginGroup = True
                    Menu.Items.Add(i)


                    i = CreateMenuItem("Format Cells...", Menu.Column, MenuInfo.MenuCommands.FormatCells, GlobalProperties.GlobalImages.GetImage16x16("Scripts"))
                    i.BeginGroup = True
                    Menu.Items.Add(i)

                    i = CreateMenuItem("Advanced Column Properties", Menu.Column, MenuInfo.MenuCommands.ColumnProperties, GlobalProperties.GlobalImages.GetImage16x16("Properties"))
                    i.BeginGroup = False
                    Menu.Items.Add(i)

                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' A left click on a column header also selects every row of the view, alongside the header's
    ''' own click behaviour such as sorting.
    ''' </summary>
    Private Sub GridView1_MouseDown(sender As Object, e As MouseEventArgs)
        Dim View As GridView = TryCast(sender, GridView)
        Dim ht As GridHitInfo = View.CalcHitInfo(e.Location)
        If (ht.HitTest = GridHitTest.Column) AndAlso (e.Button = System.Windows.Forms.MouseButtons.Left) Then
            View.SelectAll()
        End If

    End Sub

    ''' <summary>
    ''' Fires for every view the control creates, e.g. a detail view opened from a master row, so
    ''' that view gets the same options, handlers and column sizing as the main view.
    ''' </summary>
    Private Sub GridControl_ViewRegistered(sender As Object, e As ViewOperationEventArgs) Handles GridControl.ViewRegistered

        Dim View As GridView = TryCast(e.View, GridView)
        If View IsNot Nothing Then
            RegisterView(View)
            AutoResizeAndFormatColumns(View)
        End If
    End Sub

    Private Sub GridView1_RowStyle(sender As Object, e As DevExpress.XtraGrid.Views.Grid.RowStyleEventArgs)
        ' Quick exit while no view has a mark dictionary at all; a view with an empty dictionary
        ' still passes and simply finds no match below.
        If m_BookmarkRowColors?.Count = 0 Then Exit Sub

        Dim view As GridView = TryCast(sender, GridView)
        If view IsNot Nothing AndAlso m_BookmarkRowColors.ContainsKey(view) Then
            Dim lookupColors As Dictionary(Of Color, HashSet(Of Integer)) = m_BookmarkRowColors(view)
            For Each colorRowNumbers As KeyValuePair(Of Color, HashSet(Of Integer)) In lookupColors
                ' Transparent is skipped because plain bookmarks are drawn in the indicator
                ' instead; the first color whose set holds the row's data source index wins and
                ' the loop stops.
                If Not colorRowNumbers.Key = Color.Transparent AndAlso colorRowNumbers.Value.Contains(view.GetDataSourceRowIndex(e.RowHandle)) Then
                    ' HighPriority lets this background win over the view's other row appearances,
                    ' and the text turns white to stay readable on the mark color.
                    e.HighPriority = True
                    e.Appearance.BackColor = colorRowNumbers.Key
                    e.Appearance.ForeColor = DevExpress.LookAndFeel.DXSkinColors.IconColors.White
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub GridView1_CustomScrollAnnotation(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Grid.GridCustomScrollAnnotationsEventArgs)
        If m_BookmarkRowColors?.Count = 0 Then Exit Sub

        Dim gv As GridView = TryCast(sender, GridView)
        If gv IsNot Nothing AndAlso m_BookmarkRowColors.ContainsKey(gv) Then

            ' The list is replaced rather than appended to, so only this view's marks appear on
            ' its scrollbar.
            e.Annotations = New List(Of GridScrollAnnotationInfo)()

            For Each lookupCollor As KeyValuePair(Of Color, HashSet(Of Integer)) In m_BookmarkRowColors(gv)
                Dim markColor As Color = lookupCollor.Key
                ' Plain bookmarks have no visible color of their own, so they are annotated with
                ' the skin's black color.
                If markColor = Color.Transparent Then
                    markColor = SkinHelpers.Instance.BlackSkinColor
                End If

                For Each rowNumber As Integer In lookupCollor.Value
                    ' Stored numbers are data source indices; converting back to a row handle puts
                    ' the annotation where the record currently sits after sorting or filtering.
                    Dim rowHandle As Integer = gv.GetRowHandle(rowNumber)
                    Dim annotationInfo As New GridScrollAnnotationInfo() With {.Color = markColor, .RowHandle = rowHandle}
                    e.Annotations.Add(annotationInfo)
                Next

            Next
        End If
    End Sub

    Private Sub gridView1_CustomDrawRowIndicator(sender As Object, e As DevExpress.XtraGrid.Views.Grid.RowIndicatorCustomDrawEventArgs)
        Try                                                                                                                             ' This event can raise exceptions. 
            ' Shows 1-based row numbers with group separators: handle 0 shows "1" and handle 1233
            ' shows "1,234"; group and other special rows have negative handles and get no text.
            If e.Info.IsRowIndicator Then
                If e.RowHandle >= 0 Then
                    e.Info.DisplayText = (e.RowHandle + 1).ToString("#,##0")
                Else
                    e.Info.DisplayText = ""
                End If

                e.Info.ImageIndex = -1

            End If
        Catch ex As Exception
        End Try


        Try 'draw bookmark image in the cell if row data is bookmarked


            ' Bookmark icons apply only to data rows, and the handler stops early while no view
            ' has marks.
            If e.RowHandle < 0 Then Exit Sub
            If m_BookmarkRowColors?.Count = 0 Then Exit Sub

            Dim view As GridView = TryCast(sender, GridView)
            If view Is Nothing Then Exit Sub


            If e.Info.ImageIndex = 6 OrElse e.Info.ImageIndex = 7 Then
                e.Info.ImageIndex = If(e.RowHandle = view.FocusedRowHandle, 0, -1)
            End If

            If Not IsRowBookamrked(view, e.RowHandle) Then
                Exit Sub
            End If

            ' The default indicator, including the number set above, is painted first so the
            ' bookmark icon lands on top of it; Handled then stops the grid from painting the
            ' indicator a second time.
            e.DefaultDraw()

            ' A 12x12 icon from the global image store, placed at the middle right of the
            ' indicator cell so it sits beside the row number.
            Dim ImageToDraw As Image = GlobalProperties.GlobalImages.GetSvgImage("Actions_Bookmark", 12, 12)

            ' Find a place the image should be drawn
            Dim ImageRectangle As Rectangle = PlacementHelper.Arrange(ImageToDraw.Size, e.Bounds, ContentAlignment.MiddleRight)

            ' Draw the image
            e.Cache.DrawImageUnscaled(ImageToDraw, ImageRectangle)
            ' Prevent the default drawing
            e.Handled = True

        Catch ex2 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Exceptions thrown by toolbar subscribers are swallowed so a focus change is never
    ''' interrupted.
    ''' </summary>
    Private Sub GridControl_FocusedViewChanged(sender As Object, e As ViewFocusEventArgs) Handles GridControl.FocusedViewChanged
        Try
            RaiseEvent UpdateToolbarCommands(e.View)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Every handler is removed before being added, so repeated calls for the same view, as Init
    ''' and RegisterView both make, leave the same subscriptions as a single call.
    ''' </summary>
    Protected Overridable Sub RegisterViewEventHandlers(ByVal v As GridView)
        If v IsNot Nothing Then
            RemoveHandler v.CustomDrawRowIndicator, AddressOf gridView1_CustomDrawRowIndicator
            RemoveHandler v.KeyDown, AddressOf GridView1_KeyDown
            RemoveHandler v.DoubleClick, AddressOf GridView1_DoubleClick
            RemoveHandler v.PopupMenuShowing, AddressOf GridView1_PopupMenuShowing
            RemoveHandler v.MouseDown, AddressOf GridView1_MouseDown
            RemoveHandler v.CustomScrollAnnotation, AddressOf GridView1_CustomScrollAnnotation
            RemoveHandler v.CustomDrawRowIndicator, AddressOf gridView1_CustomDrawRowIndicator
            RemoveHandler v.RowStyle, AddressOf GridView1_RowStyle

            ' Reading frmFilterHistory here can create the owned history form; filter changes on
            ' every registered view are then recorded in that one form.
            RemoveHandler v.ColumnFilterChanged, AddressOf frmFilterHistory.GridView_ColumnFilterChangedHandler
            RemoveHandler v.MouseUp, AddressOf Me.View_MouseUp

            AddHandler v.CustomDrawRowIndicator, AddressOf gridView1_CustomDrawRowIndicator
            AddHandler v.KeyDown, AddressOf GridView1_KeyDown
            AddHandler v.DoubleClick, AddressOf GridView1_DoubleClick
            AddHandler v.PopupMenuShowing, AddressOf GridView1_PopupMenuShowing
            AddHandler v.MouseDown, AddressOf GridView1_MouseDown
            AddHandler v.CustomScrollAnnotation, AddressOf GridView1_CustomScrollAnnotation
            AddHandler v.CustomDrawRowIndicator, AddressOf gridView1_CustomDrawRowIndicator
            AddHandler v.RowStyle, AddressOf GridView1_RowStyle

            AddHandler v.ColumnFilterChanged, AddressOf frmFilterHistory.GridView_ColumnFilterChangedHandler
            AddHandler v.MouseUp, AddressOf Me.View_MouseUp
        End If
    End Sub

    ''' <summary>
    ''' Central dispatcher for toolbar and context-menu commands, each acting on ActiveView; any
    ''' exception, including the NotImplementedException for an unhandled value, goes to the
    ''' application handler instead of propagating to the caller.
    ''' </summary>
    Public Sub ExecuteCommand(cmd As ToolbarCommands)

        Try

            ' The global exception stack is emptied before each command, so what it holds
            ' afterwards comes from this command only.
            Services.GlobalExcStackReportingException.GlobalExceptionStackService?.Exceptions.Clear()

            Select Case cmd
                Case ToolbarCommands.CopyHeaders
                    CopyWithHeaders = Not CopyWithHeaders

                Case ToolbarCommands.CopyFormatted
                    CopyFormatted = Not CopyFormatted

                Case ToolbarCommands.SaveSelectionOnly
                    SaveSelectionOnly = Not SaveSelectionOnly

                Case ToolbarCommands.ConditionalFormatting
                    ConditionalFormating()
                Case ToolbarCommands.AddFormulaField
                    AddFormulaColumn()

                Case ToolbarCommands.Properties
                    If GlobalProperties.AppForms IsNot Nothing Then
                        GlobalProperties.AppForms.PropertiesObject = GridView
                    End If

                Case ToolbarCommands.ColumnChooser
                    ActiveView.ShowCustomization()

                Case ToolbarCommands.PivotGrid
                    ShowPivotGrid()

                ' Editing is enabled only while the popup edit form is shown; the Finally restores
                ' the previous Editable flag and editing mode even if showing the form throws.
                Case ToolbarCommands.EditForm
                    Dim b As Boolean = ActiveView.OptionsBehavior.Editable
                    Dim state As GridEditingMode = ActiveView.OptionsBehavior.EditingMode
                    Try
                        ActiveView.OptionsBehavior.Editable = True
                        ActiveView.OptionsBehavior.EditingMode = GridEditingMode.EditFormInplaceHideCurrentRow

                        ActiveView.ShowPopupEditForm()
                    Finally
                        ActiveView.OptionsBehavior.Editable = b
                        ActiveView.OptionsBehavior.EditingMode = state
                    End Try

                Case ToolbarCommands.GroupPanel
                    ActiveView.OptionsView.ShowGroupPanel = Not ActiveView.OptionsView.ShowGroupPanel

                Case ToolbarCommands.ExpandAllGroups
                    ActiveView.ExpandAllGroups()

                Case ToolbarCommands.CollapseAllGroups
                    ActiveView.CollapseAllGroups()

                Case ToolbarCommands.FilterEditor
                    ActiveView.ShowFilterEditor(Nothing)

                Case ToolbarCommands.ShowFindPanel
                    ActiveView.ShowFindPanel()

                Case ToolbarCommands.AutoFilterRow
                    ActiveView.OptionsView.ShowAutoFilterRow = Not ActiveView.OptionsView.ShowAutoFilterRow

                Case ToolbarCommands.ClearFilter
                    ActiveView.ClearColumnsFilter()

                Case ToolbarCommands.FilterHistroy
                    ' Toggles visibility of the shared history form and focuses it when it becomes
                    ' visible; Previous and Next below step through its recorded filters.
                    frmFilterHistory.Visible = Not frmFilterHistory.Visible

                    If frmFilterHistory.Visible Then
                        frmFilterHistory.Focus()
                    End If

                Case ToolbarCommands.FilterPrevious
                    frmFilterHistory.PreviousFilter()

                Case ToolbarCommands.FilterNext
                    frmFilterHistory.NextFilter()

                Case ToolbarCommands.Copy
                    CopySelectionToClipboard()

                Case ToolbarCommands.CopyWithHeaders
                    CopySelectionToClipboard(True, False)

                Case ToolbarCommands.CopyWithoutHeaders
                    CopySelectionToClipboard(False, False)

                Case ToolbarCommands.CopyFormatedWithHeaders
                    CopySelectionToClipboard(True, True)

                Case ToolbarCommands.CopyFormatedWithoutHeaders
                    CopySelectionToClipboard(False, True)

                ' Toggles between Search, which highlights matches, and Filter, which hides
                ' non-matching rows; any behaviour other than Search switches to Search.
                Case ToolbarCommands.FindBehiveInSearchMode
                    If ActiveView.OptionsFind.Behavior <> FindPanelBehavior.Search Then
                        ActiveView.OptionsFind.Behavior = FindPanelBehavior.Search
                    Else
                        ActiveView.OptionsFind.Behavior = FindPanelBehavior.Filter
                    End If

                ' Turning checkbox selection on also forces multi-select; turning it off falls
                ' back to cell selection, not to whatever mode was active before.
                Case ToolbarCommands.CheckBoxSelection
                    If ActiveView.OptionsSelection.MultiSelectMode <> GridMultiSelectMode.CheckBoxRowSelect Then
                        ActiveView.OptionsSelection.MultiSelect = True
                        ActiveView.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CheckBoxRowSelect
                    Else
                        ActiveView.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect
                    End If

                ' Toggles between cell and row selection; from checkbox mode it goes to cell
                ' selection.
                Case ToolbarCommands.CellSelection
                    If ActiveView.OptionsSelection.MultiSelectMode <> GridMultiSelectMode.CellSelect Then
                        ActiveView.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect
                    Else
                        ActiveView.OptionsSelection.MultiSelectMode = GridMultiSelectMode.RowSelect
                    End If

                Case ToolbarCommands.SingleRowSelection
                    ActiveView.OptionsSelection.MultiSelect = Not ActiveView.OptionsSelection.MultiSelect

                Case ToolbarCommands.SelectAll
                    ' SelectAll needs multi-select, so it is switched on first when the view is in
                    ' single-row mode.
                    If Not ActiveView.OptionsSelection.MultiSelect Then
                        ActiveView.OptionsSelection.MultiSelect = True
                    End If
                    ActiveView.SelectAll()

                Case ToolbarCommands.ClearSelection
                    ActiveView.ClearSelection()

                Case ToolbarCommands.ShowPreview, ToolbarCommands.PreviewSelection
                    ShowPreviewWindow()

                Case ToolbarCommands.AddToNotesSelectedRows
                    AddSelectedRowsToNotes()

                Case ToolbarCommands.AddToNotesSelectedText
                    AddSelectionToNotes()

                Case ToolbarCommands.ShowInNotepad
                    ShowInNotepad()

                Case ToolbarCommands.Print
                    Print()

                Case ToolbarCommands.PrintPreview
                    PrintPreview()

                Case ToolbarCommands.SaveAs
                    SaveAs()

                Case ToolbarCommands.Share
                    OpenShareDialogBox()

                Case ToolbarCommands.SendMail
                    OpenSendMailDialogBox()

                Case ToolbarCommands.ClearLayout
                    ' The data is refreshed before the reset, which then rebuilds the columns from
                    ' the refreshed source.
                    ActiveView.RefreshData()
                    ClearLayout()

                Case ToolbarCommands.ColumnHeaders
                    ActiveView.OptionsView.ShowColumnHeaders = Not ActiveView.OptionsView.ShowColumnHeaders

                Case ToolbarCommands.Footer
                    ActiveView.OptionsView.ShowFooter = Not ActiveView.OptionsView.ShowFooter

                Case ToolbarCommands.GroupFooter
                    ActiveView.OptionsView.GroupFooterShowMode =
                        If(ActiveView.OptionsView.GroupFooterShowMode = GroupFooterShowMode.Hidden, GroupFooterShowMode.VisibleAlways, GroupFooterShowMode.Hidden)

                Case ToolbarCommands.RowIndicator
                    ActiveView.OptionsView.ShowIndicator = Not ActiveView.OptionsView.ShowIndicator

                Case ToolbarCommands.GroupedColumns
                    ActiveView.OptionsView.ShowGroupedColumns = Not ActiveView.OptionsView.ShowGroupedColumns

                Case ToolbarCommands.OddEvenRow
                    ' Odd and even flags are flipped independently and then copied to the print
                    ' options, so printed output keeps the on-screen banding.
                    ActiveView.OptionsView.EnableAppearanceOddRow = Not ActiveView.OptionsView.EnableAppearanceOddRow
                    ActiveView.OptionsView.EnableAppearanceEvenRow = Not ActiveView.OptionsView.EnableAppearanceEvenRow
                    ActiveView.OptionsPrint.EnableAppearanceOddRow = ActiveView.OptionsView.EnableAppearanceOddRow
                    ActiveView.OptionsPrint.EnableAppearanceEvenRow = ActiveView.OptionsView.EnableAppearanceEvenRow

                Case ToolbarCommands.HorizontalLines
                    ' Default counts as shown, so the first toggle from Default hides the lines;
                    ' the same rule holds for vertical lines below.
                    If (ActiveView.OptionsView.ShowHorizontalLines = DefaultBoolean.Default) OrElse ActiveView.OptionsView.ShowHorizontalLines = DefaultBoolean.True Then
                        ActiveView.OptionsView.ShowHorizontalLines = DefaultBoolean.False
                    Else
                        ActiveView.OptionsView.ShowHorizontalLines = DefaultBoolean.True
                    End If

                Case ToolbarCommands.VerticalLines
                    If (ActiveView.OptionsView.ShowVerticalLines = DefaultBoolean.Default) OrElse ActiveView.OptionsView.ShowVerticalLines = DefaultBoolean.True Then
                        ActiveView.OptionsView.ShowVerticalLines = DefaultBoolean.False
                    Else
                        ActiveView.OptionsView.ShowVerticalLines = DefaultBoolean.True
                    End If

                Case ToolbarCommands.ScrollBarAnnotations
                    ShowScrollBarsAnnotations = Not ShowScrollBarsAnnotations

                Case ToolbarCommands.EditMode
                    [ReadOnly] = Not [ReadOnly]

                Case ToolbarCommands.CellMerge
                    ActiveView.OptionsView.AllowCellMerge = Not ActiveView.OptionsView.AllowCellMerge

                Case ToolbarCommands.ColumnAutoWidth
                    ActiveView.OptionsView.ColumnAutoWidth = Not ActiveView.OptionsView.ColumnAutoWidth

                Case ToolbarCommands.RowAutoHeight
                    ActiveView.OptionsView.RowAutoHeight = Not ActiveView.OptionsView.RowAutoHeight

                Case ToolbarCommands.ToggleBookmarks
                    ToggleBookmarkSelection()

                Case ToolbarCommands.NextBookmark
                    ' Count is the number of color keys in the view's dictionary, and a color
                    ' whose set was emptied stays as a key, so once any mark has been made the
                    ' custom scroll annotations are used for navigation; before that it just moves
                    ' one row.
                    If BookmarkRowColors IsNot Nothing AndAlso BookmarkRowColors.Count > 0 Then
                        ActiveView.MoveToNextScrollAnnotation(ScrollAnnotationKind.Custom)
                    Else
                        ActiveView.MoveNext()
                    End If

                Case ToolbarCommands.PreviousBookmark
                    If BookmarkRowColors IsNot Nothing AndAlso BookmarkRowColors.Count > 0 Then
                        ActiveView.MoveToPrevScrollAnnotation(ScrollAnnotationKind.Custom)
                    Else
                        ActiveView.MovePrev()
                    End If

                Case ToolbarCommands.ClearBookmarks
                    ClearBookmarks()

                Case ToolbarCommands.MarkError
                    ToggleSelectedRowsColor(SkinHelpers.Instance.ErrorColor)
                Case ToolbarCommands.MarkWarning
                    ToggleSelectedRowsColor(SkinHelpers.Instance.WarningColor)
                Case ToolbarCommands.MarkQuestion
                    ToggleSelectedRowsColor(SkinHelpers.Instance.QuestionColor)
                Case ToolbarCommands.MarkSuccess
                    ToggleSelectedRowsColor(SkinHelpers.Instance.SuccessColor)

                Case ToolbarCommands.DoubleClickCommand
                    ' The prompt starts from the stored command; a Nothing result leaves it
                    ' unchanged, while an empty string is stored and turns double-click commands
                    ' off, since DoRowDoubleClick exits on a blank string.
                    Dim newValue As String = AlreLor.WinForms.InputBox.Show("Run this command on mouse double click in data grid. You can pass these parametars: {CellValue}, {CellText}, {RowNumber} as well as the value/text of any cell in the row by using {ColumnName}/{ColumnName_Text} or {ColumnIndex}, {ColumnIndex_Text} where ColumnName is the displayed caption of the column and ColumnIndex is the index number of the column (starting with {1}. For instance, to do a Google Search on double click on the cell text you can use this command: http://www.google.com/search?q={CellText}", "Run this command on mouse double click on grid row/cell", DoubleClickCommandString)
                    If newValue IsNot Nothing Then
                        DoubleClickCommandString = newValue
                    End If

                ' Handled as a no-op so this check item never reaches the Case Else exception.
                Case ToolbarCommands.CurrentViewOnly

                ' Every enum value needs a Case above; a missing one ends in this exception, which
                ' the Catch below reports.
                Case Else
                    Throw New NotImplementedException("Grid command handler is not implemented: " & cmd.ToString())

            End Select

        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pivot windows opened from this grid; a user close only hides them, and the DataSource setter
    ''' reloads each of them.
    ''' </summary>
    Private m_PivotGrids As List(Of frmPivotGrid) = Nothing
    Private Sub ShowPivotGrid()
        Dim ds = GridControl.DataSource
        If ds Is Nothing Then
            GlobalAppProperties.MessageBoxes.ShowWarning("There is no data loaded", "")
            Return
        End If

        If m_PivotGrids Is Nothing Then
            m_PivotGrids = New List(Of frmPivotGrid)
        End If


        Dim PivotGrid As frmPivotGrid
        ' A new window is created when none exists or when exactly Ctrl is held, so Ctrl+Shift
        ' does not count; otherwise the most recently created window is reused.
        If m_PivotGrids.Count = 0 OrElse Control.ModifierKeys = Keys.Control Then
            PivotGrid = New frmPivotGrid()
            PivotGrid.MdiParent = GridControl.FindForm?.MdiParent

            ' A user close hides the window and cancels the close, so it stays in the list for
            ' reuse and is later disposed by DataGridControl_Disposed; closes for other reasons
            ' proceed.
            AddHandler PivotGrid.FormClosing, Sub(s, e)
                                                  If e.CloseReason = CloseReason.UserClosing Then
                                                      CType(s, Form).Visible = False
                                                      e.Cancel = True
                                                  End If
                                              End Sub

            ' Numbered before it is added: with two windows already open the new title is the
            ' caption followed by "[Pivot Table 3]".
            PivotGrid.Text = String.Format("{0} [Pivot Table {1}]", Me.Caption, m_PivotGrids.Count + 1)
            m_PivotGrids.Add(PivotGrid)
        Else
            PivotGrid = m_PivotGrids(m_PivotGrids.Count - 1)
        End If

        ' The window is loaded from the current source every time, including when an existing one
        ' is reused.
        PivotGrid.LoadData(ds)


        GlobalProperties.AppForms.OpenForm(PivotGrid, False, True)

    End Sub

    Private Sub ShowPreviewWindow()
        ' The preview is filled through the working indicator helper with the grid control passed
        ' along, so the user sees that work is in progress while it is built.
        WorkingIndicator.Current.LongOperationOnUI(
        Sub()
            GlobalProperties.AppForms?.SetPreviewContent(ActiveView)
        End Sub, GridControl)
    End Sub

    Public Sub AddSelectionToNotes()

        ' Every row break gains a dashed separator line and every tab becomes a line break, so
        ' each cell lands on its own line: cells a, b in one row and c, d in the next become a, b,
        ' dashes, c, d on separate lines. The null-conditional skips both replacements when
        ' nothing is selected.
        Dim text As String = GetSelectedText(False)?.Replace(vbCrLf, vbCrLf & "-------------------------------" & vbCrLf).Replace(vbTab, vbCrLf)

        If Not String.IsNullOrWhiteSpace(text) Then
            WorkingIndicator.Current.LongOperationOnUI(
            Sub()
                GlobalProperties.AppForms?.AddToNotes(text)
            End Sub, GridControl)
        End If
    End Sub

    Public Sub ShowInNotepad()

        ' Same cell-per-line layout as AddSelectionToNotes; Notepad is opened only when the
        ' resulting text is not blank.
        Dim text As String = GetSelectedText(False)?.Replace(vbCrLf, vbCrLf & "-------------------------------" & vbCrLf).Replace(vbTab, vbCrLf)

        If Not String.IsNullOrWhiteSpace(text) Then
            WinHelpers.ExternalWinPrograms.ShowInNotepad(text)
        End If

    End Sub
    Public Sub AddSelectedRowsToNotes()
        WorkingIndicator.Current.LongOperationOnUI(
        Sub()
            ' Passes the view itself rather than text, so the notes receive the selected rows'
            ' data.
            GlobalProperties.AppForms?.AddToNotes(ActiveView)
        End Sub, GridControl)
    End Sub

    ''' <summary>
    ''' Returns the view to defaults: clears filters, column errors, grouping, selection, sorting
    ''' and format rules, reapplies SetGridProperties and rebuilds columns from the data source.
    ''' Layout is suspended throughout and resumed in Finally, and GridLayoutChanged is raised with
    ''' True to mark a full reset.
    ''' </summary>
    Public Sub ClearLayout()
        Try
            GridControl.SuspendLayout()
            ActiveView.ResetAutoFilterConditions()
            ActiveView.ClearColumnErrors()
            ActiveView.ClearDocument()
            ActiveView.ClearGrouping()
            ActiveView.ClearSelection()
            ActiveView.ClearSorting()
            ActiveView.FormatConditions.Clear()
            ActiveView.ActiveFilterString = ""
            SetGridProperties(ActiveView)

            ActiveView.PopulateColumns()
            AutoResizeAndFormatColumns()


            RaiseEvent GridLayoutChanged(Me, True)
        Finally
            GridControl.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Applies the application's default options to one view inside BeginUpdate and EndUpdate, so
    ''' the view updates once; EndUpdate runs in Finally even if a setting throws. These defaults
    ''' make the view read-only, which is why RegisterView calls SetEditMode after this.
    ''' </summary>
    Public Sub SetGridProperties(ByVal gview As GridView)
        Try
            gview.BeginUpdate()
            gview.OptionsFind.AllowFindPanel = True
            gview.OptionsFind.AlwaysVisible = False
            gview.OptionsFind.ClearFindOnClose = True
            gview.OptionsFind.HighlightFindResults = True
            gview.OptionsFind.ShowCloseButton = True
            ' The find panel waits 700 ms after typing stops before searching, searches every
            ' column through the "*" pattern and filters rather than highlights by default.
            gview.OptionsFind.FindDelay = 700
            gview.OptionsFind.FindFilterColumns = "*"
            gview.OptionsFind.Behavior = DevExpress.XtraEditors.FindPanelBehavior.Filter
            gview.OptionsFind.FindMode = DevExpress.XtraEditors.FindMode.Always
            gview.OptionsFind.ShowClearButton = True
            gview.OptionsFind.ShowFindButton = True
            gview.OptionsFind.SearchInPreview = False
            gview.OptionsFind.ParserKind = FindPanelParserKind.Mixed
            gview.OptionsFind.Condition = FilterCondition.Default

            gview.OptionsClipboard.ShowProgress = ProgressMode.Automatic

            gview.OptionsFilter.AllowColumnMRUFilterList = True
            gview.OptionsFilter.AllowMRUFilterList = True
            gview.OptionsFilter.AllowFilterEditor = True
            gview.OptionsFilter.AllowMultiSelectInCheckedFilterPopup = True
            gview.OptionsFilter.ColumnFilterPopupMode = ColumnFilterPopupMode.Classic
            gview.OptionsFilter.DefaultFilterEditorView = FilterEditorViewMode.VisualAndText
            gview.OptionsFilter.ShowAllTableValuesInCheckedFilterPopup = True
            gview.OptionsFilter.ShowAllTableValuesInFilterPopup = True
            gview.OptionsFilter.UseNewCustomFilterDialog = True

            gview.OptionsSelection.MultiSelect = True
            gview.OptionsSelection.UseIndicatorForSelection = True
            gview.OptionsSelection.EnableAppearanceFocusedCell = False
            gview.OptionsSelection.EnableAppearanceFocusedRow = True
            ' Cell selection is the starting mode; the CellSelection and CheckBoxSelection
            ' commands switch away from it.
            gview.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect
            gview.OptionsSelection.ShowCheckBoxSelectorInPrintExport = DefaultBoolean.False


            gview.OptionsView.ColumnAutoWidth = False
            gview.OptionsView.RowAutoHeight = True
            gview.OptionsView.HeaderFilterButtonShowMode = DevExpress.XtraEditors.Controls.FilterButtonShowMode.SmartTag
            gview.OptionsView.EnableAppearanceEvenRow = True
            gview.OptionsView.EnableAppearanceOddRow = True
            gview.OptionsView.ShowIndicator = True
            gview.OptionsView.ShowFooter = True
            gview.OptionsView.ShowGroupPanel = False
            gview.OptionsView.WaitAnimationOptions = WaitAnimationOptions.Indicator
            gview.OptionsView.GroupFooterShowMode = GroupFooterShowMode.Hidden
            gview.OptionsView.NewItemRowPosition = NewItemRowPosition.None
            gview.OptionsView.BestFitMode = GridBestFitMode.Fast
            ' Best fit, used by AutoResizeAndFormatColumns, measures at most 1001 rows in fast
            ' mode, which bounds the work of column sizing on large results.
            gview.OptionsView.BestFitMaxRowCount = 1001

            gview.OptionsCustomization.AllowColumnMoving = True
            gview.OptionsCustomization.AllowColumnResizing = True
            gview.OptionsCustomization.AllowFilter = True
            gview.OptionsCustomization.AllowGroup = True
            gview.OptionsCustomization.AllowQuickHideColumns = True
            gview.OptionsCustomization.AllowRowSizing = False
            gview.OptionsCustomization.AllowSort = True

            gview.OptionsHint.ShowCellHints = True
            gview.OptionsHint.ShowColumnHeaderHints = True
            gview.OptionsHint.ShowFooterHints = True

            gview.OptionsBehavior.CacheValuesOnRowUpdating = DevExpress.Data.CacheRowValuesMode.Disabled
            gview.OptionsBehavior.AllowAddRows = DefaultBoolean.False
            gview.OptionsBehavior.AllowDeleteRows = DefaultBoolean.False
            gview.OptionsBehavior.AllowFixedGroups = DefaultBoolean.False
            gview.OptionsBehavior.Editable = False
            gview.OptionsBehavior.ReadOnly = True
            gview.OptionsClipboard.CopyColumnHeaders = DefaultBoolean.False
            gview.OptionsClipboard.ClipboardMode = ClipboardMode.PlainText

            gview.OptionsPrint.AllowCancelPrintExport = True
            gview.OptionsPrint.AutoWidth = True
            gview.OptionsPrint.EnableAppearanceEvenRow = False
            gview.OptionsPrint.EnableAppearanceOddRow = True
            gview.OptionsPrint.ExpandAllDetails = True
            gview.OptionsPrint.ExpandAllGroups = True
            gview.OptionsPrint.PrintDetails = True
            gview.OptionsPrint.PrintFixedColumnsOnEveryPage = True
            gview.OptionsPrint.PrintFooter = True
            gview.OptionsPrint.PrintGroupFooter = True
            gview.OptionsPrint.PrintHeader = True
            gview.OptionsPrint.PrintHorzLines = True
            gview.OptionsPrint.PrintPreview = True
            gview.OptionsPrint.PrintSelectedRowsOnly = False
            gview.OptionsPrint.PrintVertLines = True
            ' The print and export progress display is shown only when the process runs
            ' interactively.
            gview.OptionsPrint.ShowPrintExportProgress = Environment.UserInteractive
            gview.OptionsPrint.UsePrintStyles = True
            gview.OptionsPrint.PrintFilterInfo = False

            gview.OptionsScrollAnnotations.ShowCustomAnnotations = DefaultBoolean.True
            gview.OptionsScrollAnnotations.ShowErrors = DefaultBoolean.True
            gview.OptionsScrollAnnotations.ShowFocusedRow = DefaultBoolean.True
            gview.OptionsScrollAnnotations.ShowSelectedRows = DefaultBoolean.True

            gview.AppearancePrint.HeaderPanel.TextOptions.VAlignment = VertAlignment.Top
            gview.AppearancePrint.HeaderPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
            gview.AppearancePrint.Row.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
            gview.AppearancePrint.OddRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap


            gview.OptionsDetail.AllowZoomDetail = True
            gview.OptionsDetail.AutoZoomDetail = False
            gview.OptionsDetail.DetailMode = DetailMode.Classic
            gview.OptionsDetail.EnableDetailToolTip = True
            gview.OptionsDetail.EnableMasterViewMode = True
            gview.OptionsDetail.ShowDetailTabs = True
            gview.OptionsDetail.ShowEmbeddedDetailIndent = DefaultBoolean.True
            gview.OptionsDetail.SmartDetailExpand = True
            gview.OptionsDetail.SmartDetailHeight = True

            gview.Appearance.HeaderPanel.TextOptions.VAlignment = VertAlignment.Top
            gview.Appearance.HeaderPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
            gview.OptionsPrint.AutoWidth = True


            gview.OptionsMenu.ShowConditionalFormattingItem = True
            gview.OptionsMenu.ShowGroupSummaryEditorItem = True

            ' The same storage flags as the GridLayout getter, so a layout saved from a freshly
            ' configured view also carries appearance and format rules.
            gview.OptionsLayout.StoreAppearance = True
            gview.OptionsLayout.StoreFormatRules = True
            gview.OptionsLayout.StoreAllOptions = True
            gview.OptionsLayout.Columns.StoreAppearance = True
            gview.OptionsLayout.Columns.StoreAllOptions = True
            gview.OptionsLayout.Columns.AddNewColumns = True
            gview.OptionsLayout.Columns.RemoveOldColumns = False

            gview.GridControl.UseEmbeddedNavigator = True

            Dim n = gview.GridControl.EmbeddedNavigator
            n.TextLocation = NavigatorButtonsTextLocation.End
            ' Navigator text is placed after the buttons in a two-value form such as "15 of 230".
            n.TextStringFormat = "{0} of {1}"

            ' Editing buttons start hidden; SetEditMode shows Remove and CancelEdit when the grid
            ' becomes editable.
            n.Buttons.Edit.Visible = False

            n.Buttons.First.Visible = True
            n.Buttons.Last.Visible = True
            n.Buttons.NextPage.Visible = True
            n.Buttons.PrevPage.Visible = True

            n.Buttons.EndEdit.Visible = False
            n.Buttons.Append.Visible = False
            n.Buttons.Remove.Visible = False
            n.Buttons.CancelEdit.Visible = False

        Finally
            gview.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Editable and ReadOnly are always set as opposites. Edit mode allows adding and deleting
    ''' rows, puts a new-item row at the bottom and swaps the navigator's page buttons for Remove
    ''' and CancelEdit; read-only mode reverses each of those settings.
    ''' </summary>
    Private Sub SetEditMode(ByVal gview As GridView, ByVal bEdit As Boolean)
        Try
            gview.BeginUpdate()
            gview.OptionsBehavior.Editable = bEdit
            gview.OptionsBehavior.ReadOnly = Not bEdit
            If bEdit Then
                gview.OptionsBehavior.AllowAddRows = DefaultBoolean.True
                gview.OptionsBehavior.AllowDeleteRows = DefaultBoolean.True
                gview.OptionsBehavior.EditingMode = GridEditingMode.Inplace

                gview.OptionsView.NewItemRowPosition =
                    NewItemRowPosition.Bottom
                gview.OptionsView.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowOnlyInEditor

                Dim n = gview.GridControl.EmbeddedNavigator

                n.Buttons.CancelEdit.Visible = True
                n.Buttons.Remove.Visible = True
                n.Buttons.NextPage.Visible = False
                n.Buttons.PrevPage.Visible = False

            Else
                gview.OptionsBehavior.AllowAddRows = DefaultBoolean.False
                gview.OptionsBehavior.AllowDeleteRows = DefaultBoolean.False

                gview.OptionsBehavior.EditingMode = GridEditingMode.Default

                gview.OptionsView.NewItemRowPosition = NewItemRowPosition.None
                gview.OptionsView.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.Default

                Dim n = gview.GridControl.EmbeddedNavigator
                n.Buttons.CancelEdit.Visible = False
                n.Buttons.Remove.Visible = False
                n.Buttons.NextPage.Visible = True
                n.Buttons.PrevPage.Visible = True

            End If
        Finally
            gview.EndUpdate()
        End Try


    End Sub

    Private Sub ExportToTextFile(fname As String)


        Dim targetFile = ServiceProviders.Instance.GetProvider(Of Services.UI.ICommonDialogsService)().ShowSaveFile(fname, "Tab Separated Values files (*.tsv)|*.tsv|Comma Separated Values files (*.csv)|*.csv", Nothing, 0)
        If targetFile IsNot Nothing Then

            If GlobalProperties.AppForms IsNot Nothing Then
                GlobalProperties.AppForms.StatusBarText = "Saving file..."
            End If
            Dim isCSV As Boolean = False
            If targetFile.EndsWith(".csv", StringComparison.OrdinalIgnoreCase) Then isCSV = True
            Dim exportOptions As New TextExportOptions(",", Encoding.UTF8, TextExportMode.Value)
            Dim exportOptionsTSV As New TextExportOptions(vbTab, Encoding.UTF8, TextExportMode.Value)
            exportOptions.QuoteStringsWithSeparators = True
            exportOptionsTSV.QuoteStringsWithSeparators = True
            If isCSV Then
                ActiveView.ExportToText(targetFile, exportOptions)
            Else
                ActiveView.ExportToText(targetFile, exportOptionsTSV)
            End If

            HelpersUI.ReportFileSaved(targetFile)
        End If
    End Sub

    ''' <summary>
    ''' With no focused column or a bound one, a new unbound column is created; with an unbound
    ''' column focused, its expression editor opens instead. Cancelling the name prompt returns
    ''' before GridLayoutChanged is raised.
    ''' </summary>
    Public Sub AddFormulaColumn()


        Dim focusedColumn = ActiveView.FocusedColumn

        If focusedColumn Is Nothing OrElse focusedColumn.UnboundType = DevExpress.Data.UnboundColumnType.Bound Then
            Dim DefaultColumnName = ""
            ' Finds the lowest free default name: with "Formula column 1" and "Formula column 2"
            ' present, it proposes "Formula column 3".
            For i As Integer = 1 To Integer.MaxValue
                DefaultColumnName = "Formula column " & i
                If ActiveView.Columns(DefaultColumnName) Is Nothing Then
                    Exit For
                End If
            Next
            ' Repeats until the name is empty, which cancels, or unused; a taken name shows an
            ' error and the prompt comes back with that name prefilled.
            Do
                DefaultColumnName = AlreLor.WinForms.InputBox.Show("Please enter column name", "New formula column", DefaultColumnName)
                If DefaultColumnName = "" Then
                    Exit Sub
                ElseIf ActiveView.Columns(DefaultColumnName) IsNot Nothing Then
                    GlobalAppProperties.MessageBoxes.ShowError("Column with name '" & DefaultColumnName &
                    "' already exists. Please choose different column name", "")
                End If
            Loop While ActiveView.Columns(DefaultColumnName) IsNot Nothing

            focusedColumn = ActiveView.AddUnboundColumn(DefaultColumnName, DefaultColumnName)
        Else
            ActiveView.ShowUnboundExpressionEditor(focusedColumn)
        End If

        RaiseEvent GridLayoutChanged(Me, False)

    End Sub

    ''' <summary>
    ''' The dialog edits rules for the focused column of the focused view and is disposed by Using
    ''' once closed; GridLayoutChanged follows so the new rules can be saved with the layout.
    ''' </summary>
    Public Sub ConditionalFormating()
        Using frm As New frmConditionsEditor(DirectCast(GridControl.FocusedView, GridView).FocusedColumn, GridControl.FindForm())
            frm.StartPosition = FormStartPosition.CenterScreen

            GridControl.FindForm?.Refresh()

            HelpersUI.ShowDialog(frm)
        End Using

        RaiseEvent GridLayoutChanged(Me, False)
    End Sub

    Public Sub AutoResizeAndFormatColumns()
        AutoResizeAndFormatColumns(ActiveView)
    End Sub

    Public Sub Print()
        ActiveView.PrintDialog()
    End Sub

    Public Sub PrintPreview()
        ActiveView.ShowRibbonPrintPreview()
    End Sub

    ''' <summary>
    ''' Formatting runs before best fit, so column widths are measured after the display formats are
    ''' applied.
    ''' </summary>
    Private Sub AutoResizeAndFormatColumns(ByVal gview As GridView)
        XtraGridHelpers.HelperFunctions.FormatColumns(gview, False)
        gview.BestFitColumns(True)
    End Sub

    Public Sub RefreshDataSource()
        GridControl.RefreshDataSource()
    End Sub

    ''' <summary>
    ''' Each argument is tri-state: True or False overrides the view's clipboard option for this
    ''' copy, Nothing keeps it. The original header and mode settings are saved first and restored
    ''' in Finally, so nothing set here persists. Nothing is copied while the trial is expired.
    ''' </summary>
    Public Sub CopySelectionToClipboard(Optional bIncludeHeaders As Boolean? = Nothing, Optional bIncludeFormating As Boolean? = Nothing)
        If GlobalProperties.AppContext.Extensions?.IsTrialExpired Then
        Else
            Dim headers As DefaultBoolean = ActiveView.OptionsClipboard.CopyColumnHeaders
            Dim mode As ClipboardMode = ActiveView.OptionsClipboard.ClipboardMode
            Try
                If bIncludeHeaders IsNot Nothing AndAlso bIncludeHeaders Then
                    ActiveView.OptionsClipboard.CopyColumnHeaders = DefaultBoolean.True
                ElseIf bIncludeHeaders IsNot Nothing AndAlso Not bIncludeHeaders Then
                    ActiveView.OptionsClipboard.CopyColumnHeaders = DefaultBoolean.False
                End If
                If bIncludeFormating IsNot Nothing AndAlso bIncludeFormating Then
                    ActiveView.OptionsClipboard.ClipboardMode = ClipboardMode.Formatted
                ElseIf bIncludeFormating IsNot Nothing AndAlso Not bIncludeFormating Then
                    ActiveView.OptionsClipboard.ClipboardMode = ClipboardMode.PlainText
                End If
                ActiveView.OptionsClipboard.ClipboardMode = If(CopyFormatted, ClipboardMode.Formatted, ClipboardMode.PlainText)
                ActiveView.CopyToClipboard()
            Finally
                ActiveView.OptionsClipboard.CopyColumnHeaders = headers
                ActiveView.OptionsClipboard.ClipboardMode = mode
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Builds tab-separated text: cells within a row joined by tabs, rows by line breaks. bValues
    ''' takes raw values; otherwise display text is used, except in multi-line button edit columns,
    ''' which always give raw values. Returns Nothing when neither cells nor rows are selected.
    ''' </summary>
    Public Function GetSelectedText(Optional bValues As Boolean = False) As String
        Dim selectedCells As GridCell() = ActiveView.GetSelectedCells()
        ' No selected cells, as in row selection, falls back to the selected rows, taking every
        ' column in the Columns collection, hidden ones included, and ending each row with a line
        ' break.
        If selectedCells Is Nothing OrElse selectedCells.Length = 0 Then
            Dim selectedRows As Integer() = ActiveView.GetSelectedRows()
            If selectedRows Is Nothing OrElse selectedRows.Length = 0 Then
                Return Nothing
            End If

            Dim sb As New StringBuilder
            Dim bFirstCell As Boolean = True
            For Each row In selectedRows

                For Each c As DevExpress.XtraGrid.Columns.GridColumn In ActiveView.Columns
                    Dim text As String
                    If bValues Then
                        text = ActiveView.GetRowCellValue(row, c)?.ToString()
                    ElseIf TypeOf c.ColumnEdit Is RepositoryItemMultiLineButtonEdit Then
                        text = ActiveView.GetRowCellValue(row, c)?.ToString()
                    Else
                        text = ActiveView.GetRowCellDisplayText(row, c)?.ToString()
                    End If
                    If Not bFirstCell Then
                        sb.Append(vbTab)
                    End If
                    sb.Append(If(text, ""))
                    bFirstCell = False
                Next
                sb.AppendLine()
                bFirstCell = True
            Next
            Return sb.ToString()
        End If

        ' Cell path: a line break is written whenever the row handle changes, with none before the
        ' first row and none after the last. Cells (r0,A)=x, (r0,B)=y, (r1,A)=z give x, tab, y,
        ' line break, z. Cells of one row end up on one line only when the selection lists them
        ' together.
        Dim sb1 As New StringBuilder
        Dim row1 As Integer = -1

        Dim bFirstRow1 As Boolean = True
        Dim bFirstCell1 As Boolean = True

        For Each cell In selectedCells
            Dim text1 As String
            If bValues Then
                text1 = ActiveView.GetRowCellValue(cell.RowHandle, cell.Column)?.ToString()
            ElseIf TypeOf cell.Column.ColumnEdit Is RepositoryItemMultiLineButtonEdit Then
                text1 = ActiveView.GetRowCellValue(cell.RowHandle, cell.Column)?.ToString()
            Else
                text1 = ActiveView.GetRowCellDisplayText(cell.RowHandle, cell.Column)?.ToString()
            End If

            If row1 <> cell.RowHandle Then
                If Not bFirstRow1 Then
                    sb1.AppendLine()
                End If
                bFirstRow1 = False
                bFirstCell1 = True
            End If
            If Not bFirstCell1 Then
                sb1.Append(vbTab)
            End If
            sb1.Append(If(text1, ""))
            bFirstCell1 = False
            row1 = cell.RowHandle
        Next
        Return sb1.ToString()
    End Function

    Public Sub CopySelectedValuesToClipboard()
        ' Copies raw values rather than display text, e.g. 1500 instead of 1,500.00; nothing
        ' happens while the trial is expired.
        If GlobalProperties.AppContext.Extensions?.IsTrialExpired Then
        Else
            WinHelpers.ClipboardThreadSafe.SetText(GetSelectedText(True))
        End If
    End Sub

    Public Sub CopySelectedTextToClipboard()
        ' Copies display text as shown in the cells; nothing happens while the trial is expired.
        If GlobalProperties.AppContext.Extensions?.IsTrialExpired Then
        Else
            WinHelpers.ClipboardThreadSafe.SetText(GetSelectedText(False))
        End If
    End Sub

    ''' <summary>
    ''' The editor opens read-only when the grid is; a non-empty result only brings a warning,
    ''' because the edited text is never written back to any cell.
    ''' </summary>
    Public Sub ShowSelectionTextInEditor()
        Dim Ntext = GetSelectedText(False)
        Dim r = ServiceProviders.Instance.GetProvider(Of Services.UI.ICommonDialogsService)().ShowMultiLineTextEditor(Ntext, [ReadOnly])
        If Not String.IsNullOrEmpty(r) Then
            GlobalAppProperties.MessageBoxes.ShowWarning("The cell value won't be changed although you clicked OK. The data set is not editable.", "")
        End If
    End Sub

    Public Sub SaveAs(Optional ByVal DefaultFileName As String = Nothing)

        ' Default name priority: an explicit argument, then the last exported path, then the view
        ' caption. Characters invalid in file names become spaces, so a caption "Errors: A/B"
        ' gives "Errors  A B".
        If DefaultFileName Is Nothing Then
            If m_SavedFileName IsNot Nothing Then
                DefaultFileName = m_SavedFileName
            Else
                DefaultFileName = Me.Caption.ReplaceAll(Path.GetInvalidFileNameChars, " ")
            End If
        Else
            DefaultFileName = DefaultFileName.ReplaceAll(Path.GetInvalidFileNameChars, " ")
        End If

        Dim fname As String = ServiceProviders.Instance.GetProvider(Of Services.UI.ICommonDialogsService)().ShowSaveFile(DefaultFileName, AlreLor.WinForms.Services.WinCommonDialogsService.CreateDialogFilter({
                                                                                       "Excel files (*.xlsx)|*.xlsx",
                                                                                        "Excel 2003 files (*.xls)|*.xls",
                                       "Tab Separated File (*.tsv)|*.tsv",
                                       "Comma Separated File (*.csv)|*.csv",
                                       "Portable Document Format (*.pdf)|*.pdf",
                                       "Word file (*.docx)|*.docx",
                                       "HTML file (*.html)|*.html",
                                       "Web Archive, single file (*.mht)|*.mht",
                                       "Rich Text Format (*.rtf)|*.rtf",
                                       "Text File (*.txt)|*.txt",
                                         "All files (*.*)|*.*"}), Nothing, 0)


        ' A Nothing result means no path was chosen, and nothing is exported.
        If fname IsNot Nothing Then
            Save(fname, True)

        End If
    End Sub

    ''' <summary>
    ''' Picks the exporter from the lowercased extension; ".pdf" ignores the prepared options, and
    ''' any unmatched extension such as ".tsv" or ".txt" uses the text exporter. The options from
    ''' PrintingHelpers must match the type each branch casts to. The path is remembered as the
    ''' default for the next SaveAs.
    ''' </summary>
    Public Sub Save(fname As String, Optional bReportFileSaved As Boolean = True)

        If GlobalProperties.AppForms IsNot Nothing Then
            GlobalProperties.AppForms.StatusBarText = "Saving results file " & fname
        End If
        Dim ExportOptions As ExportOptionsBase = PrintingHelpers.GetPrintingOptions(fname)

        With GridControl
            If fname.ToLower.EndsWith(".xlsx") Then
                .ExportToXlsx(fname, CType(ExportOptions, XlsxExportOptions))
            ElseIf fname.ToLower.EndsWith(".xls") Then
                .ExportToXls(fname, CType(ExportOptions, XlsExportOptions))
            ElseIf fname.ToLower.EndsWith(".rtf") Then
                .ExportToRtf(fname, CType(ExportOptions, RtfExportOptions))
            ElseIf fname.ToLower.EndsWith(".pdf") Then
                .ExportToPdf(fname)
            ElseIf fname.ToLower.EndsWith(".csv") Then
                .ExportToCsv(fname, CType(ExportOptions, CsvExportOptions))
            ElseIf fname.ToLower.EndsWith(".docx") Then
                .ExportToDocx(fname, CType(ExportOptions, DocxExportOptions))
            ElseIf fname.ToLower.EndsWith(".html") Then
                .ExportToHtml(fname, CType(ExportOptions, HtmlExportOptions))
            ElseIf fname.ToLower.EndsWith(".mht") Then
                .ExportToMht(fname, CType(ExportOptions, MhtExportOptions))
            Else
                .ExportToText(fname, CType(ExportOptions, TextExportOptions))
            End If
        End With

        m_SavedFileName = fname

        If bReportFileSaved Then
            HelpersUI.ReportFileSaved(fname)
        End If
    End Sub

    ''' <summary>
    ''' Prepares one export delegate per supported format, each writing to the temp folder as
    ''' caption plus extension, e.g. Events.xlsx and Events.csv; the wizard decides which to run.
    ''' The Finally restores the remembered save path, which those exports overwrite, and deletes
    ''' whichever temp files exist, even if the wizard throws.
    ''' </summary>
    Private Sub OpenShareDialogBox()

        Dim DefaultFileName = Me.Caption.Trim.ReplaceAll(Path.GetInvalidFileNameChars, " ")
        Dim exportFunctions = New List(Of frmFileSharingWizard.FileExportDelegate)
        Dim savedFileName As String = m_SavedFileName
        Try
            Dim tmpFile As String = Path.Combine(Path.GetTempPath(), DefaultFileName)

            For Each type In SupportedExportFormatsOfDataGrid
                exportFunctions.Add(New frmFileSharingWizard.FileExportDelegate With {
                    .FilePath = tmpFile & "." & type,
                    .ExportDelegate = CType(Sub(f As String)
                                                Save(f, True)
                                            End Sub, Action(Of String))
            })
            Next

            CommonUiDialogs.ShowFileSharingWizard(exportFunctions, False)
        Finally
            m_SavedFileName = savedFileName
            For Each exportRec In exportFunctions
                If IO.File.Exists(exportRec.FilePath) Then
                    IO.File.Delete(exportRec.FilePath)
                End If
            Next
        End Try
    End Sub
    Private Sub OpenSendMailDialogBox()

        ' Always exports an .xlsx named after the trimmed caption to the temp folder and hands it
        ' to the e-mail client; once ShowEmailClient returns, the remembered path is restored and
        ' the temp file deleted.
        Dim tmpFile As String = Me.Caption.Trim.ReplaceAll(Path.GetInvalidFileNameChars, " ") & ".xlsx"
        Dim savedFileName As String = m_SavedFileName

        Try
            tmpFile = Path.Combine(Path.GetTempPath(), tmpFile)
            Save(tmpFile, True)
            CommonUiDialogs.ShowEmailClient(tmpFile, True)
        Finally
            m_SavedFileName = savedFileName
            If IO.File.Exists(tmpFile) Then
                IO.File.Delete(tmpFile)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Two behaviours: a double click on a hyperlink cell opens the cell value as a process target,
    ''' otherwise the user's command template is filled with the row's values and started. Each asks
    ''' for confirmation only until the user first agrees.
    ''' </summary>
    Private Sub DoRowDoubleClick(view As GridView, pt As Point)

        Try
            Dim info As GridHitInfo = view.CalcHitInfo(pt)
            If info.InRowCell AndAlso (TypeOf info.Column.ColumnEdit Is RepositoryItemHyperLinkEdit) Then
                ' After the first confirmation the flag stays set, so later hyperlinks open
                ' without asking for the life of this helper; declining skips the hyperlink and
                ' continues to the command template.
                If m_dontAskForHyperlinkOpen OrElse GlobalAppProperties.MessageBoxes.ShowConfirm("Would you like to open this URL (this message will not be shown anymore after your confirmation)?", "") Then
                    m_dontAskForHyperlinkOpen = True
                    Dim p As New Process
                    Dim value = view.GetRowCellValue(info.RowHandle, info.Column)
                    p.StartInfo.FileName = If(value Is Nothing, String.Empty, value.ToString())
                    p.StartInfo.Verb = "open"
                    p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                    p.Start()
                    Exit Sub
                End If
            End If

            If String.IsNullOrWhiteSpace(DoubleClickCommandString) Then Exit Sub

            ' Runs only when the click hit a row or a cell; {RowNumber} receives the 0-based row
            ' handle, unlike the 1-based number shown in the indicator.
            If info.InRow OrElse info.InRowCell Then
                Dim cmd = DoubleClickCommandString
                Dim cellValue As String = ""
                Dim cellText As String = ""
                If info.Column IsNot Nothing Then
                    cellValue = info.View.GetRowCellValue(info.RowHandle, info.Column).ToString
                    cellText = info.View.GetRowCellDisplayText(info.RowHandle, info.Column)
                End If

                ' Fixed placeholders are filled before the per-column ones: a template
                ' "search?q={CellText}" on a cell showing "abc" becomes "search?q=abc".
                cmd = StringHelpers.ReplaceString(cmd, "{CellValue}", cellValue, False)
                cmd = StringHelpers.ReplaceString(cmd, "{CellText}", cellText, False)
                cmd = StringHelpers.ReplaceString(cmd, "{RowNumber}", info.RowHandle, False)

                ' Columns are numbered from 1 in Columns collection order, hidden ones included:
                ' {2} is the second column's value and {2_Text} its display text, while {Caption}
                ' and {Caption_Text} do the same by header caption.
                Dim colIndex As Integer = 1
                For Each c As DevExpress.XtraGrid.Columns.GridColumn In info.View.Columns
                    If c IsNot Nothing Then
                        Dim value As String = info.View.GetRowCellValue(info.RowHandle, c)?.ToString()
                        Dim text As String = info.View.GetRowCellDisplayText(info.RowHandle, c)

                        cmd = StringHelpers.ReplaceString(cmd, "{" & c.GetCaption() & "}", value, False)
                        cmd = StringHelpers.ReplaceString(cmd, "{" & colIndex & "}", value, False)
                        cmd = StringHelpers.ReplaceString(cmd, "{" & colIndex & "_Text}", text, False)
                        cmd = StringHelpers.ReplaceString(cmd, "{" & c.GetCaption() & "_Text}", text, False)
                        colIndex += 1
                    End If
                Next

                ' The filled command is shown in the confirmation; declining leaves the flag
                ' clear, so nothing runs and the next double click asks again.
                If Not m_bRunDoubleClickCommand AndAlso GlobalAppProperties.MessageBoxes.ShowConfirm("The following command will run on mouse double-click event. Do you agree (this message will not be displayed next time)?" & vbCrLf & vbCrLf & cmd, "") Then
                    m_bRunDoubleClickCommand = True
                End If
                If m_bRunDoubleClickCommand Then
                    Process.Start(cmd)
                End If
            End If
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Order matters: defaults first, then SetEditMode overrides their read-only settings with the
    ''' helper's mode, then handlers, then column formatting and best fit.
    ''' </summary>
    Protected Sub RegisterView(ByVal gv As DevExpress.XtraGrid.Views.Grid.GridView)
        SetGridProperties(gv)

        SetEditMode(gv, Not m_ReadOnly)
        RegisterViewEventHandlers(gv)
        AutoResizeAndFormatColumns(gv)
    End Sub

    ' Menu Item Creation
    Private Function CreateMenuCheckItem(ByVal caption As String, ByVal column As GridColumn, ByVal cmd As MenuInfo.MenuCommands, ByVal image As Image) As DXMenuCheckItem
        ' The check mark mirrors the column's current Fixed value; other commands leave the item
        ' unchecked. Clicks go to OnMenuClick, and the Tag carries the column and the command.
        Dim check As Boolean = False
        Select Case cmd
            Case MenuInfo.MenuCommands.ColumnFixedNone
                check = (column.Fixed = FixedStyle.None)
            Case MenuInfo.MenuCommands.ColumnFixedLeft
                check = (column.Fixed = FixedStyle.Left)
            Case MenuInfo.MenuCommands.ColumnFixedRight
                check = (column.Fixed = FixedStyle.Right)
        End Select
        Dim item As New DXMenuCheckItem(caption, check, image, New EventHandler(AddressOf OnMenuClick))
        item.Tag = New MenuInfo(column, cmd)
        Return item
    End Function
    Private Function CreateMenuItem(ByVal caption As String, ByVal column As GridColumn, ByVal cmd As MenuInfo.MenuCommands, ByVal image As Image) As DXMenuItem
        ' Plain item variant with the same Tag and click routing as the check item.
        Dim item As New DXMenuItem(caption, New EventHandler(AddressOf OnMenuClick), image)
        item.Tag = New MenuInfo(column, cmd)
        Return item
    End Function

    ''' <summary>
    ''' Reads the MenuInfo from the clicked item's Tag and ignores items without one. Fixing
    ''' commands change the column from the Tag, while footer, merge and selection commands act on
    ''' ActiveView.
    ''' </summary>
    Private Sub OnMenuClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim Item As DXMenuItem = TryCast(sender, DXMenuItem)
            Dim info As MenuInfo = TryCast(Item.Tag, MenuInfo)

            If info Is Nothing Then Exit Sub
            Select Case info.cmd
                Case MenuInfo.MenuCommands.ColumnFixedNone
                    info.Column.Fixed = FixedStyle.None
                Case MenuInfo.MenuCommands.ColumnFixedLeft
                    info.Column.Fixed = FixedStyle.Left
                Case MenuInfo.MenuCommands.ColumnFixedRight
                    info.Column.Fixed = FixedStyle.Right
                Case MenuInfo.MenuCommands.SelectColumn
                    ' Selects rows 0 through RowCount-1 in that one column; with 250 rows the
                    ' cells of rows 0 to 249 are selected.
                    ActiveView.SelectCells(0, info.Column, info.Column.View.RowCount - 1, info.Column)
                Case MenuInfo.MenuCommands.GridShowFooter
                    ActiveView.OptionsView.ShowFooter = Not ActiveView.OptionsView.ShowFooter
                Case MenuInfo.MenuCommands.GridShowGroupFooter
                    ' Any mode other than VisibleAlways switches to VisibleAlways, and
                    ' VisibleAlways switches to Hidden.
                    ActiveView.OptionsView.GroupFooterShowMode = If(ActiveView.OptionsView.GroupFooterShowMode <> GroupFooterShowMode.VisibleAlways, GroupFooterShowMode.VisibleAlways, GroupFooterShowMode.Hidden)
                Case MenuInfo.MenuCommands.MergeCells
                    ActiveView.OptionsView.AllowCellMerge = Not ActiveView.OptionsView.AllowCellMerge
                Case MenuInfo.MenuCommands.ColumnProperties
                    If GlobalProperties.AppForms IsNot Nothing Then
                        GlobalProperties.AppForms.PropertiesObject = info.Column
                    End If
                Case MenuInfo.MenuCommands.GridProperties
                    If GlobalProperties.AppForms IsNot Nothing Then
                        GlobalProperties.AppForms.PropertiesObject = ActiveView
                    End If
                Case MenuInfo.MenuCommands.FormatCells
                    Dim d = info.Column.DisplayFormat.FormatString
                    ' The dialog returns a pair whose first item is the new format string; Nothing
                    ' means it was cancelled and the format stays as it was.
                    Dim newValue = CommonDevExpressUiDialogs.GetFormatString(d, DirectCast(GridControl, System.ComponentModel.Component))
                    If newValue IsNot Nothing Then
                        Dim description = newValue.Item2
                        d = newValue.Item1
                        info.Column.DisplayFormat.FormatString = d
                    End If
                Case MenuInfo.MenuCommands.SaveAs
                    SaveAs()
            End Select
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for items whose Tag does not start with the CellContextMenuCommands type name,
    ''' so the caller can try toolbar commands; otherwise runs the command and returns True, even
    ''' when it failed and was reported. The member name is the text after the last dot of the Tag,
    ''' e.g. ClearFilterForThisColumn.
    ''' </summary>
    Private Function ExecuteCellContextMenuCommand(ByVal Column As GridColumn, ByVal cellValue As Object, ByVal cellText As String, sender As Object, e As DXMenuItemEventArgs) As Boolean
        Try
            If e.Item.Tag Is Nothing Then Return False
            If Not e.Item.Tag.ToString().StartsWith(GetType(CellContextMenuCommands).FullName) Then Return False

            Dim cmdName As String = e.Item.Tag.ToString().Substring(e.Item.Tag.ToString().LastIndexOf(".") + 1)
            Dim cmd As CellContextMenuCommands = CType([Enum].Parse(GetType(CellContextMenuCommands), cmdName), CellContextMenuCommands)

            Select Case cmd
                Case CellContextMenuCommands.ShowSelectedText
                    ShowSelectionTextInEditor()
                Case CellContextMenuCommands.CopySelectedText
                    CopySelectedTextToClipboard()
                ' Copies the display text captured when the menu opened, whatever else is
                ' selected.
                Case CellContextMenuCommands.CopyFocusedCell
                    If GlobalProperties.AppContext.Extensions?.IsTrialExpired Then
                        Return True
                    End If
                    WinHelpers.ClipboardThreadSafe.SetText(cellText)
                Case CellContextMenuCommands.CopySelectedValues
                    CopySelectedValuesToClipboard()
                Case CellContextMenuCommands.PreviewSelection
                    ExecuteCommand(ToolbarCommands.PreviewSelection)
                Case CellContextMenuCommands.SelectEntireColumn
                    ActiveView.SelectCells(0, Column, Column.View.RowCount - 1, Column)
                Case CellContextMenuCommands.SelectRowsWithThisCellValue
                    ' Selection changes are batched between BeginSelection and EndSelection;
                    ' EndSelection runs in Finally so the view never stays in batch mode after a
                    ' failure.
                    Try
                        ActiveView.BeginSelection()
                        Dim rowHandles = XtraGridHelpers.HelperFunctions.GetRowHandlesByColumnValue(ActiveView, Column, cellValue)
                        For Each rowHandle In rowHandles
                            ActiveView.SelectRow(rowHandle)
                        Next
                    Finally
                        ActiveView.EndSelection()
                    End Try
                Case CellContextMenuCommands.FilterRowsByThisCellValue
                    ' Sets an equals auto-filter to the clicked value on that column;
                    ' ClearFilterForThisColumn below removes it by passing Nothing with the
                    ' default condition.
                    ActiveView.SetAutoFilterValue(Column, cellValue, AutoFilterCondition.Equals)
                Case CellContextMenuCommands.ClearFilterForThisColumn
                    ActiveView.SetAutoFilterValue(Column, Nothing, AutoFilterCondition.Default)
                Case CellContextMenuCommands.ToggleBookmarksForThisCellValue
                    ' Each marking case collects every row whose value in this column equals the
                    ' clicked value and toggles all of them with one color; Transparent is the
                    ' plain bookmark.
                    Dim rowHandles = XtraGridHelpers.HelperFunctions.GetRowHandlesByColumnValue(ActiveView, Column, cellValue)
                    ToggleBookmarks(rowHandles.ToArray(), Color.Transparent)
                Case CellContextMenuCommands.MarkErrorsForThisCellValue
                    Dim rowHandles = XtraGridHelpers.HelperFunctions.GetRowHandlesByColumnValue(ActiveView, Column, cellValue)
                    ToggleBookmarks(rowHandles.ToArray(), SkinHelpers.Instance.ErrorColor)
                Case CellContextMenuCommands.MarkWarningForThisCellValue
                    Dim rowHandles = XtraGridHelpers.HelperFunctions.GetRowHandlesByColumnValue(ActiveView, Column, cellValue)
                    ToggleBookmarks(rowHandles.ToArray(), SkinHelpers.Instance.WarningColor)
                Case CellContextMenuCommands.MarkQuestionForThisCellValue
                    Dim rowHandles = XtraGridHelpers.HelperFunctions.GetRowHandlesByColumnValue(ActiveView, Column, cellValue)
                    ToggleBookmarks(rowHandles.ToArray(), SkinHelpers.Instance.QuestionColor)
                Case CellContextMenuCommands.MarkSuccessForThisCellValue
                    Dim rowHandles = XtraGridHelpers.HelperFunctions.GetRowHandlesByColumnValue(ActiveView, Column, cellValue)
                    ToggleBookmarks(rowHandles.ToArray(), SkinHelpers.Instance.SuccessColor)
                Case CellContextMenuCommands.ClearBookmarksForThisCellValue
                    Dim rowHandles = XtraGridHelpers.HelperFunctions.GetRowHandlesByColumnValue(ActiveView, Column, cellValue)
                    ClearBookmarks(rowHandles.ToArray())
                Case Else
                    Throw New NotImplementedException()
            End Select
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Commands of the cell context menu. CreateCellContextMenu builds its items from these members
    ''' and their attributes, and ExecuteCellContextMenuCommand maps a clicked item back by member
    ''' name, so renaming a member affects both.
    ''' </summary>
    Private Enum CellContextMenuCommands
        <MenuItemAttribute(ImageKey:="Edit", ToolTip:="Open text editor with selected text for easier preview and instant change if needed but the values wont be saved in the result set")>
        ShowSelectedText
        <MenuItemAttribute(ImageKey:="Copy", BeginGroup:=True, ToolTip:="Copy the selected cells with text formatting (ex. 1,500.00).")>
        CopySelectedText
        <MenuItemAttribute(ImageKey:="Copy", ToolTip:="Copy the selected cells without text formatting (ex. 1500).")>
        CopySelectedValues

        <MenuItemAttribute(ImageKey:="Preview", Caption:="Preview selected rows", BeginGroup:=True)>
        PreviewSelection
        <MenuItemAttribute(ImageKey:="SelectTableColumn")>
        SelectEntireColumn

        <MenuPage("Focused Cell")>
        <MenuItemAttribute(ImageKey:="Copy", ToolTip:="Copy the text of focused cell regarding the rest of the selection.")>
        CopyFocusedCell

        <MenuItemAttribute(ImageKey:="SelectTableRow", BeginGroup:=True)>
        SelectRowsWithThisCellValue
        <MenuItemAttribute(ImageKey:="Filter", BeginGroup:=True)>
        FilterRowsByThisCellValue
        <MenuItemAttribute(ImageKey:="ClearFilter")>
        ClearFilterForThisColumn

        <MenuItemAttribute(ImageKey:="Bookmark", BeginGroup:=True)>
        ToggleBookmarksForThisCellValue
        <MenuItemAttribute(ImageKey:="error", BeginGroup:=True)>
        MarkErrorsForThisCellValue
        <MenuItemAttribute(ImageKey:="warning")>
        MarkWarningForThisCellValue
        <MenuItemAttribute(ImageKey:="question")>
        MarkQuestionForThisCellValue
        <MenuItemAttribute(ImageKey:="success")>
        MarkSuccessForThisCellValue

        <MenuItemAttribute(ImageKey:="ClearBookmarks", BeginGroup:=True)>
        ClearBookmarksForThisCellValue

    End Enum

    ''' <summary>
    ''' Commands shared by the toolbar, the row-indicator menu and the cell menu; attributes give
    ''' page, group, caption, image, shortcut and whether the item is a check item. ExecuteCommand
    ''' needs a Case for every member, and menu clicks are mapped back by member name.
    ''' </summary>
    Public Enum ToolbarCommands
        <MenuPage(Caption:="Grid")>
        <MenuGroup(Caption:="Actions")>
        <MenuItemAttribute(ImageKey:="Preview")>
        ShowPreview = 1
        <MenuItemAttribute(ImageKey:="Pivot", Caption:="Pivot grid", ToolTip:="Open pivot grid and chart to analyze the data of the currently selected data grid view. Hold CTRL to always open new pivot grid window.")>
        PivotGrid
        <MenuItemAttribute(ImageKey:="FormatAsTable", BeginGroup:=True)>
        ConditionalFormatting
        <MenuItemAttribute(ImageKey:="AddCalculatedField")>
        AddFormulaField
        <MenuItemAttribute(ImageKey:="FormatCells", Shortcut:=Shortcut.CtrlD)>
        EditForm
        <MenuGroup(Caption:="Columns And Grouping")>
        <MenuItemAttribute(ImageKey:="AddColumn")>
        ColumnChooser
        <MenuItemAttribute(ImageKey:="ExpandFieldPivotTable", BeginGroup:=True)>
        ExpandAllGroups
        <MenuItemAttribute(ImageKey:="CollapseFieldPivotTable")>
        CollapseAllGroups
        <MenuGroup(Caption:="All properties")>
        <MenuItemAttribute(ImageKey:="Properties", Caption:="Advanced Grid Properties", BeginGroup:=True)>
        Properties
        <MenuPage(Caption:="Filter")>
        <MenuGroup(Caption:="Find")>
        <MenuItemAttribute(ImageKey:="find", Shortcut:=Shortcut.CtrlF, ToolTip:="Highlight search results in cells across all columns. Find panel uses the OR operator to build a search query trough all fields. The operator changes to AND only when a user explicitly adds the + sign. Example: ""administrator Bob +IT"" filter string is treated as the ""(administrator AND Bob) OR (Bob AND IT)"". To search for a string that contains a space character, you need to enclose this string in quotation marks. You can type - to exclude records that contain a specific word.")>
        ShowFindPanel
        <MenuItemAttribute(IsCheckItem:=True, Caption:="Show non matching", ToolTip:="Sets whether records that do not match the query (from the find panel) are hidden. If checked find will highlight search results on the scrollbar. Otherwise it will hide records that do not match a query.")>
        FindBehiveInSearchMode
        <MenuGroup(Caption:="Filters")>
        <MenuItemAttribute(ImageKey:="filter")>
        FilterEditor
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="MasterFilter", Shortcut:=Shortcut.CtrlShiftF)>
        AutoFilterRow
        <MenuItemAttribute(ImageKey:="ClearFilter", BeginGroup:=True)>
        ClearFilter
        <MenuGroup(Caption:="Filter History")>
        <MenuItemAttribute(ImageKey:="HistoryItem", BeginGroup:=True)>
        FilterHistroy
        <MenuItemAttribute(Caption:="Previous", ImageKey:="Prev", ToolTip:="Apply previous filter from the filter history", BeginGroup:=True, Shortcut:=Shortcut.CtrlShiftZ)>
        FilterPrevious
        <MenuItemAttribute(Caption:="Next", ImageKey:="Next", ToolTip:="Apply Next filter from the filter history", Shortcut:=Shortcut.CtrlShiftX)>
        FilterNext
        <MenuPage(Caption:="Selection")>
        <MenuGroup(Caption:="Selection Actions")>
        <MenuItemAttribute(ImageKey:="Select All", BeginGroup:=True)>
        SelectAll
        <MenuItemAttribute(ImageKey:="Clear")>
        ClearSelection
        <MenuGroup(Caption:="Selection Type")>
        <MenuItemAttribute(ImageKey:="CheckButtons", IsCheckItem:=True, Shortcut:=Shortcut.CtrlShiftC)>
        CheckBoxSelection
        <MenuGroup(Caption:="Copy row data")>
        <MenuItemAttribute(ImageKey:="Copy", Caption:="Copy w/ headers", ToolTip:="Copy values to clipboard with headers.")>
        CopyWithHeaders
        <MenuItemAttribute(ImageKey:="Copy", Caption:="Copy w/o headers", ToolTip:="Copy values to clipboard without headers.")>
        CopyWithoutHeaders
        <MenuItemAttribute(ImageKey:="Copy", Caption:="Copy formated w/ headers", ToolTip:="Copy values and cell formating  to clipboard with headers.")>
        <MenuGroup(Caption:="Copy formated data")>
        CopyFormatedWithHeaders
        <MenuItemAttribute(ImageKey:="Copy", Caption:="Copy formated w/o headers", ToolTip:="Copy values and cell formating to clipboard without headers.")>
        CopyFormatedWithoutHeaders
        <MenuGroup(Caption:="Copy to clipboard")>
        <MenuItemAttribute(ImageKey:="Copy", ToolTip:="Default copy command. Copy values to clipboard including or excluding column headers or cell formatting depending on the toolbar selection. You can also copy just values or display text with right click on the grid cells.")>
        Copy
        <MenuItemAttribute(Caption:="With Headers", ToolTip:="Check this to copy selection to clipboard With column headers.", ImageKey:="GridColumnHeader", IsCheckItem:=True, BeginGroup:=True)>
        CopyHeaders
        CopyFormatted
        <MenuGroup(Caption:="Selected rows")>
        <MenuItemAttribute(ImageKey:="Preview", Shortcut:=Shortcut.CtrlP)>
        PreviewSelection
        <MenuItemAttribute(Caption:="Add to Notes", ImageKey:="Notes", ToolTip:="Append selected text to Notes window")>
        AddToNotesSelectedText
        <MenuItemAttribute(Caption:="Add to Notes (row data)", ImageKey:="Notes", ToolTip:="Append selected rows data to Notes window")>
        AddToNotesSelectedRows
        <MenuItemAttribute(Caption:="Show in Notepad", ImageKey:="Notes", ToolTip:="Show selected text in Windows Notepad")>
        ShowInNotepad
        <MenuPage(Caption:="Export")>
        <MenuGroup(Caption:="Export Actions")>
        <MenuItemAttribute(ToolTip:="Open Save As dialog box. Allow you to export data to various file formats including MS Excel (xlsx), TSV, CSV, PDF, MS Word, HTML, etc.")>
        SaveAs
        <MenuItemAttribute(ImageKey:="Share", ToolTip:="Open file sharing wizard. Allow you to share exported data on various services.")>
        Share
        <MenuItemAttribute(ImageKey:="SendMail", Caption:="Send by email", ToolTip:="Open default email client and attach the Excel document to the e-mail note.")>
        SendMail
        <MenuItemAttribute(Caption:="Print", ToolTip:="Open printing dialog.", BeginGroup:=True)>
        Print
        <MenuItemAttribute(Caption:="PrintPreview", ToolTip:="Open Print Preview window. Allows you to view what a printed version of the document would look like on the screen before printing a hard copy or save as some document format such as PDF, MS Word, HTML, MHT, etc.")>
        PrintPreview
        <MenuGroup(Caption:="Export Options")>
        <MenuItemAttribute(Caption:="Current View Only", IsCheckItem:=True, Checked:=False, ToolTip:="If this item is checked, export commands will export only the data from the current view (including all groups and summary fields). If not checked, data from all tabs will be exported in Excel file with multiple sheets (ex. if there are multiple data grid views produced by several queries separated with GO). Both options produce differently formatted excel file even for a single sheet, so use the one you prefer.")>
        CurrentViewOnly
        <MenuItemAttribute(Caption:="Selection Only", IsCheckItem:=True, Checked:=False, ToolTip:="Check this to export only selected rows/cells. If Not checked entire data grid Is exported.")>
        SaveSelectionOnly
        <MenuPage(Caption:="Behavior")>
        <MenuGroup(Caption:="Columns And Cells Behavior")>
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="Edit")>
        EditMode
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="MergeTableCells", BeginGroup:=True, Shortcut:=Shortcut.CtrlM)>
        CellMerge
        <MenuItemAttribute(ImageKey:="SelectTableRow", IsCheckItem:=True, Checked:=False)>
        SingleRowSelection
        <MenuItemAttribute(ImageKey:="SelectTableCell", IsCheckItem:=True, Checked:=False)>
        CellSelection
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="TableAutoFitWindow", BeginGroup:=True)>
        ColumnAutoWidth
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="TableAutoFitContents")>
        RowAutoHeight
        <MenuItemAttribute(BeginGroup:=True, ToolTip:="On double click on a grid row a system command will be started by using this command line string")>
        DoubleClickCommand
        <MenuPage(Caption:="View")>
        <MenuGroup(Caption:="View Layout")>
        <MenuItemAttribute(ImageKey:="Clear", ToolTip:="Refresh dataset, clear all formatting, reset and auto-size columns")>
        ClearLayout
        <MenuGroup(Caption:="View Properties")>
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="Header")>
        ColumnHeaders
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="Footer")>
        Footer
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="RowIndex")>
        RowIndicator
        <MenuGroup(Caption:="Rows And Lines View")>
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="GridBandedRows")>
        OddEvenRow
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="GridHorizontalLines")>
        HorizontalLines
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="GridVerticalLines")>
        VerticalLines
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="Actions_Bookmark")>
        ScrollBarAnnotations
        <MenuGroup(Caption:="Group Panel")>
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="Group", BeginGroup:=True, Shortcut:=Shortcut.CtrlG)>
        GroupPanel
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="Group", ToolTip:="Check this to display grouping columns within the view; otherwise when grouping is applied, group rows display grouping columns' values")>
        GroupedColumns
        <MenuItemAttribute(IsCheckItem:=True, ImageKey:="Footer")>
        GroupFooter
        <MenuPage(Caption:="Bookmarks")>
        <MenuItemAttribute(ImageKey:="Bookmark", Shortcut:=Shortcut.CtrlF2)>
        ToggleBookmarks
        <MenuItemAttribute(ImageKey:="error", BeginGroup:=True, Shortcut:=Shortcut.CtrlE)>
        MarkError
        <MenuItemAttribute(ImageKey:="warning", Shortcut:=Shortcut.CtrlW)>
        MarkWarning
        <MenuItemAttribute(ImageKey:="question", Shortcut:=Shortcut.CtrlQ)>
        MarkQuestion
        <MenuItemAttribute(ImageKey:="success", Shortcut:=Shortcut.CtrlR)>
        MarkSuccess
        <MenuItemAttribute(ImageKey:="ClearBookmarks", BeginGroup:=True)>
        ClearBookmarks
        <MenuItemAttribute(Caption:="Previous", ImageKey:="PreviousBookmark", Shortcut:=Shortcut.ShiftF2, BeginGroup:=True)>
        <MenuGroup(Caption:="Bookmark Navigation")>
        PreviousBookmark
        <MenuItemAttribute(Caption:="Next", ImageKey:="NextBookmark", Shortcut:=Shortcut.F2)>
        NextBookmark
    End Enum

    Private Async Sub View_MouseUp(sender As Object, e As MouseEventArgs)
        ' Right button only. A hit on a row outside its cells, or on a column header, opens the
        ' toolbar-command menu; a hit on a cell opens the cell menu, built with that cell's value
        ' and display text captured at the moment of the click.
        If e.Button = MouseButtons.Right Then
            Dim mouseControl As GridView = DirectCast(sender, GridView)


            Dim hi As GridHitInfo = mouseControl.CalcHitInfo(e.Location)

            If hi.HitTest = GridHitTest.Row OrElse (e.Button = MouseButtons.Right AndAlso hi.HitTest = GridHitTest.Column) Then
                Dim m = New DevExpress.Utils.Menu.SkinMenuManager(UserLookAndFeel.Default)
                m.ShowPopupMenu(CreateRowIndicatorContextMenu(), mouseControl.GridControl, e.Location)

            ElseIf hi.HitTest = GridHitTest.RowCell Then
                Dim cellValue As Object = hi.View.GetRowCellValue(hi.RowHandle, hi.Column)
                Dim cellText As String = hi.View.GetRowCellDisplayText(hi.RowHandle, hi.Column)
                Dim m = New DevExpress.Utils.Menu.SkinMenuManager(UserLookAndFeel.Default)
                m.ShowPopupMenu(Await CreateCellContextMenu(hi.Column, cellValue, cellText), mouseControl.GridControl, e.Location)
            End If
        End If
    End Sub

    Private Async Sub GridView1_SelectionChanged(sender As Object, e As DevExpress.Data.SelectionChangedEventArgs)
        Try
            Dim previewVisible As Boolean = If(GlobalProperties.AppForms?.PreviewWindowVisible, False)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleDebugException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the cell menu from CellContextMenuCommands and then ToolbarCommands. Clicks try the
    ''' cell commands first; anything else is matched by Tag, or by caption when the Tag is empty,
    ''' against the ToolbarCommands type name and executed.
    ''' </summary>
    Private Async Function CreateCellContextMenu(ByVal Column As GridColumn, ByVal cellValue As Object, ByVal cellText As String) As Task(Of DXPopupMenu)
        Dim mainMenu As New DXPopupMenu(GridControl)
        AddHandler mainMenu.ItemClick, Sub(sender As Object, e As DXMenuItemEventArgs)
                                           If Not ExecuteCellContextMenuCommand(Column, cellValue, cellText, sender, e) Then

                                               Dim cmd As String = If(String.IsNullOrEmpty(e.Item.Tag?.ToString()), e.Item.Caption, e.Item.Tag.ToString())
                                               If cmd.StartsWith(GetType(ToolbarCommands).FullName) Then
                                                   cmd = cmd.Substring(cmd.LastIndexOf(".") + 1)
                                                   ExecuteCommand(CType([Enum].Parse(GetType(ToolbarCommands), cmd), ToolbarCommands))
                                               End If

                                           End If
                                       End Sub

        Try
            ' A failure importing the cell commands is reported only under a debugger, and the
            ' menu still opens with the toolbar commands.
            ContextMenuHelpers.ImportMenuItemsFromEnum(mainMenu, GetType(CellContextMenuCommands), True)
        Catch ex As Exception
            If Debugger.IsAttached Then
                GlobalProperties.ExceptionHandler.HandleDebugException(ex)
            End If
        End Try

        ContextMenuHelpers.ImportMenuItemsFromEnum(mainMenu, GetType(ToolbarCommands), True)
        UpdateMenuStates(mainMenu)

        ' Removes the separator the first imported item would otherwise start with.
        mainMenu.Items(0).BeginGroup = False

        Dim moreMenu As New DXPopupMenu(GridControl)
        moreMenu.BeginGroup = True
        moreMenu.Caption = "More for selected text"

        ' The "More for selected text" submenu works on the selected text, or on the clicked
        ' cell's value when that text is blank, and is attached only if it received items.
        Try
            Dim t = GetSelectedText(False)
            If String.IsNullOrWhiteSpace(t) Then
                t = cellValue?.ToString()
            End If

            ContextMenuHelpers.ImportMenuItemsForSomeTextString(moreMenu, t)

        Catch ex As Exception
            If Debugger.IsAttached Then
                GlobalProperties.ExceptionHandler.HandleDebugException(ex)
            End If
        End Try

        If moreMenu.Items.Count > 0 Then
            mainMenu.Items.Add(moreMenu)
        End If

        ' Check marks are refreshed again after the submenu is attached.
        UpdateMenuStates(mainMenu)

        Return mainMenu
    End Function
    ''' <summary>
    ''' Entry point for callers holding a command name, e.g. "Footer"; Enum.Parse is case-sensitive
    ''' and an unknown name throws, which is caught and reported. After the command it records the
    ''' view and raises UpdateToolbarCommands so toolbar check states follow.
    ''' </summary>
    Public Sub ExecuteToolbarCommand(cmd As String, Optional e As DevExpress.Utils.Menu.DXMenuItemEventArgs = Nothing)
        Try
            If String.IsNullOrEmpty(cmd) Then Exit Sub
            Dim toolbarCommand As ToolbarCommands = CType([Enum].Parse(GetType(ToolbarCommands), cmd), ToolbarCommands)
            ExecuteCommand(toolbarCommand)
            m_PreviosView = ActiveView
            RaiseEvent UpdateToolbarCommands(ActiveView)
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Menu for row and header right-clicks; it holds only ToolbarCommands items and uses the same
    ''' Tag-or-caption matching as the cell menu.
    ''' </summary>
    Protected Function CreateRowIndicatorContextMenu() As DXPopupMenu

        Dim dxMenu As GridViewMenu = New GridViewMenu(ActiveView)
        ContextMenuHelpers.ImportMenuItemsFromEnum(dxMenu, GetType(ToolbarCommands), True)
        UpdateMenuStates(dxMenu)

        dxMenu.Items(0).BeginGroup = False

        AddHandler dxMenu.ItemClick, Sub(sender As Object, e As DevExpress.Utils.Menu.DXMenuItemEventArgs)
                                         Dim cmd As String = If(String.IsNullOrEmpty(e.Item.Tag?.ToString()), e.Item.Caption, e.Item.Tag.ToString())
                                         If cmd.StartsWith(GetType(ToolbarCommands).FullName) Then
                                             cmd = cmd.Substring(cmd.LastIndexOf(".") + 1)
                                             ExecuteCommand(CType([Enum].Parse(GetType(ToolbarCommands), cmd), ToolbarCommands))
                                         End If
                                     End Sub
        Return dxMenu
    End Function

    ''' <summary>
    ''' Walks the check-item members of DataGridControl.ToolbarCommands, finds each menu item by
    ''' caption, the attribute caption or else the enum description, and sets Checked from
    ''' ActiveView. A caption that differs between attribute and menu leaves that item's check mark
    ''' unset. CurrentViewOnly and SaveSelectionOnly are left as they are.
    ''' </summary>
    Protected Sub UpdateMenuStates(ByVal menu As DXPopupMenu)

        Try
            If ActiveView Is Nothing Then Exit Sub
            Dim cmdMenuItemType = GetType(AlreLor.WinForms.DataGridControl.ToolbarCommands)
            For Each cmd In [Enum].GetValues(cmdMenuItemType)
                Dim menuAttr = CType(Attribute.GetCustomAttribute(cmdMenuItemType.GetField([Enum].GetName(cmdMenuItemType, cmd)), GetType(MenuItemAttribute), True), MenuItemAttribute)
                If menuAttr IsNot Nothing AndAlso menuAttr.IsCheckItem Then
                    Dim caption As String = EnumDescriptionAttribute.GetEnumDescription(cmd)
                    If Not String.IsNullOrWhiteSpace(menuAttr.Caption) Then
                        caption = menuAttr.Caption
                    End If
                    Dim checkMenuItem = TryCast(ContextMenuHelpers.FindMenuItemRecursive(menu, caption), DXMenuCheckItem)

                    If checkMenuItem IsNot Nothing Then
                        Select Case CType(cmd, AlreLor.WinForms.DataGridControl.ToolbarCommands)

                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.CurrentViewOnly
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.SaveSelectionOnly
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.GroupPanel
                                checkMenuItem.Checked = ActiveView.OptionsView.ShowGroupPanel
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.AutoFilterRow
                                checkMenuItem.Checked = ActiveView.OptionsView.ShowAutoFilterRow
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.SingleRowSelection
                                checkMenuItem.Checked = Not ActiveView.OptionsSelection.MultiSelect
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.CopyHeaders
                                ' Default counts as checked here, because only an explicit False
                                ' clears the mark.
                                checkMenuItem.Checked = ActiveView.OptionsClipboard.CopyColumnHeaders <> DefaultBoolean.False

                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.CopyFormatted
                                checkMenuItem.Checked = ActiveView.OptionsClipboard.ClipboardMode = ClipboardMode.Formatted
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.ColumnHeaders
                                checkMenuItem.Checked = ActiveView.OptionsView.ShowColumnHeaders
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.Footer
                                checkMenuItem.Checked = ActiveView.OptionsView.ShowFooter
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.GroupFooter
                                checkMenuItem.Checked = ActiveView.OptionsView.GroupFooterShowMode <> GroupFooterShowMode.Hidden
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.RowIndicator
                                checkMenuItem.Checked = ActiveView.OptionsView.ShowIndicator
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.GroupedColumns
                                checkMenuItem.Checked = ActiveView.OptionsView.ShowGroupedColumns
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.OddEvenRow
                                checkMenuItem.Checked = ActiveView.OptionsView.EnableAppearanceOddRow
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.HorizontalLines
                                checkMenuItem.Checked = ActiveView.OptionsView.ShowHorizontalLines <> DefaultBoolean.False
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.VerticalLines
                                checkMenuItem.Checked = ActiveView.OptionsView.ShowVerticalLines <> DefaultBoolean.False
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.EditMode
                                checkMenuItem.Checked = Not Me.[ReadOnly]
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.CellMerge
                                checkMenuItem.Checked = ActiveView.OptionsView.AllowCellMerge
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.FindBehiveInSearchMode
                                checkMenuItem.Checked = ActiveView.OptionsFind.Behavior = FindPanelBehavior.Search
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.ColumnAutoWidth
                                checkMenuItem.Checked = ActiveView.OptionsView.ColumnAutoWidth
                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.RowAutoHeight
                                checkMenuItem.Checked = ActiveView.OptionsView.RowAutoHeight

                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.CheckBoxSelection
                                checkMenuItem.Checked = ActiveView.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CheckBoxRowSelect

                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.CellSelection
                                checkMenuItem.Checked = ActiveView.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect

                            Case AlreLor.WinForms.DataGridControl.ToolbarCommands.ScrollBarAnnotations
                                checkMenuItem.Checked = (ActiveView.OptionsScrollAnnotations.ShowCustomAnnotations = DefaultBoolean.True)

                            ' Check items without a Case are only logged, and only while a
                            ' debugger is attached.
                            Case Else


                                If Debugger.IsAttached Then
                                    GlobalAppProperties.Logger.Error("There is toolbar check item that is not updated: " & checkMenuItem.Caption, Nothing)
                                End If
                        End Select
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors are rethrown only under a debugger; otherwise the menu opens with whatever
            ' states were set before the failure.
            If Debugger.IsAttached Then
                Throw
            End If
        End Try

    End Sub
    Private m_PreviosView As BaseView

    ''' <summary>
    ''' True only for rows in the view's Transparent set, the plain bookmarks; rows marked with a
    ''' color return False. The row handle is converted to its data source index before the lookup.
    ''' </summary>
    Public Function IsRowBookamrked(view As GridView, rowHandle As Integer) As Boolean
        If m_BookmarkRowColors?.Count = 0 Then Return False
        If view Is Nothing Then Return False
        If m_BookmarkRowColors.ContainsKey(view) Then
            Dim lookupColors As Dictionary(Of Color, HashSet(Of Integer)) = m_BookmarkRowColors(view)
            If lookupColors.Count = 0 Then Return False
            For Each colorRowNumbers As KeyValuePair(Of Color, HashSet(Of Integer)) In lookupColors
                If colorRowNumbers.Key = Color.Transparent AndAlso colorRowNumbers.Value.Contains(view.GetDataSourceRowIndex(rowHandle)) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    Public Sub ClearBookmarks()
        ' Clears every color of the active view, not only plain bookmarks, then redraws.
        BookmarkRowColors?.Clear()
        RefreshView()
    End Sub

    Public Sub ToggleBookmarkSelection()
        Dim selection As Integer() = ActiveView.GetSelectedRows
        ' With no selected rows, the focused row is used instead.
        If (selection.Count = 0) Then selection = {ActiveView.FocusedRowHandle}

        ToggleBookmarks(selection, Color.Transparent)
    End Sub
    ''' <summary>
    ''' A bookmarked row has its index removed from every color set; any other row, including one
    ''' with a color mark, goes through ToggleRowColor with Transparent, which makes it a plain
    ''' bookmark.
    ''' </summary>
    Public Sub ToggleBookmark(rhandle As Integer)

        If IsRowBookamrked(ActiveView, rhandle) Then
            For Each x In BookmarkRowColors
                x.Value.Remove(ActiveView.GetDataSourceRowIndex(rhandle)) 'From values with other colors 

            Next
        Else
            ToggleRowColor(rhandle, Color.Transparent)
        End If
        RefreshView()

    End Sub

    ''' <summary>
    ''' Recomputes all scroll annotations and forces a relayout, so RowStyle and the indicator
    ''' handler redraw with the current marks.
    ''' </summary>
    Public Sub RefreshView()
        ActiveView.RefreshScrollAnnotations(ScrollAnnotationKind.All)
        ActiveView.LayoutChanged()
    End Sub

    ''' <summary>
    ''' A row holds at most one color: it is removed from every other color first, then toggled in
    ''' the target. A row marked as error and toggled with the warning color ends as warning only;
    ''' toggling warning again leaves it unmarked.
    ''' </summary>
    Public Sub ToggleRowColor(rowHandle As Integer, markColor As Color)

        For Each lookupCollor In BookmarkRowColors
            If lookupCollor.Key <> markColor Then
                lookupCollor.Value.Remove(ActiveView.GetDataSourceRowIndex(rowHandle)) 'From values with other colors 
            End If
        Next

        If Not BookmarkRowColors.ContainsKey(markColor) Then
            BookmarkRowColors(markColor) = New HashSet(Of Integer)
        End If
        If BookmarkRowColors(markColor).Contains(ActiveView.GetDataSourceRowIndex(rowHandle)) Then
            BookmarkRowColors(markColor).Remove(ActiveView.GetDataSourceRowIndex(rowHandle)) 'Remove from selected color both unmarks this color
        Else
            BookmarkRowColors(markColor).Add(ActiveView.GetDataSourceRowIndex(rowHandle))
        End If

        RefreshView()
    End Sub
    ''' <summary>
    ''' Removes the given rows from every color of the active view, leaving the other rows' marks
    ''' untouched.
    ''' </summary>
    Public Sub ClearBookmarks(sr As Integer())
        For Each rhandle As Integer In sr
            For Each x In BookmarkRowColors
                x.Value.Remove(ActiveView.GetDataSourceRowIndex(rhandle)) 'Remove bookackm color from any bookmarked row 
            Next
        Next
        RefreshView()
    End Sub

    ''' <summary>
    ''' Same per-row rule as ToggleRowColor, with one redraw at the end. Rows toggle independently:
    ''' with rows 3 and 5 selected and only row 3 already in that color, row 3 loses it and row 5
    ''' gains it. Nothing or an empty array does nothing.
    ''' </summary>
    Public Sub ToggleBookmarks(sr As Integer(), markColor As Color)


        If sr Is Nothing OrElse sr.Count = 0 Then Exit Sub

        For Each rhandle As Integer In sr
            For Each lookupCollor In BookmarkRowColors
                If lookupCollor.Key <> markColor Then
                    lookupCollor.Value.Remove(ActiveView.GetDataSourceRowIndex(rhandle)) 'From values with other colors 
                End If
            Next
            If Not BookmarkRowColors.ContainsKey(markColor) Then
                BookmarkRowColors(markColor) = New HashSet(Of Integer)
            End If
            If BookmarkRowColors(markColor).Contains(ActiveView.GetDataSourceRowIndex(rhandle)) Then
                BookmarkRowColors(markColor).Remove(ActiveView.GetDataSourceRowIndex(rhandle)) 'Remove from selected color both unmarks this color
            Else
                BookmarkRowColors(markColor).Add(ActiveView.GetDataSourceRowIndex(rhandle)) 'Else adds it with new color
            End If

        Next
        RefreshView()
    End Sub

    Public Sub ToggleSelectedRowsColor(markColor As Color)

        Dim selection As Integer() = ActiveView.GetSelectedRows
        If (selection.Count = 0) Then selection = {ActiveView.FocusedRowHandle}

        ToggleBookmarks(selection, markColor)

    End Sub

#Region "VERY IMPORTANT"
    ''' <summary>
    ''' Backing field for frmFilterHistory; stays Nothing until the property is first read or
    ''' assigned.
    ''' </summary>
    Private m_frmFilterHistory As frmGridFiltersHistory = Nothing
    ' Only a form this helper created is disposed with it; one handed in may serve other grids.
    Private m_OwnsFilterHistory As Boolean = False

    ''' <summary>
    ''' Column moves on the main view raise GridLayoutChanged so the layout can be saved; subscriber
    ''' exceptions are swallowed. Detail views are not wired to this handler.
    ''' </summary>
    Private Sub GridView_ColumnPositionChanged(sender As Object, e As EventArgs) Handles GridView.ColumnPositionChanged
        Try
            RaiseEvent GridLayoutChanged(Me, False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Grouping changes on the main view raise the same layout event, with subscriber exceptions
    ''' swallowed.
    ''' </summary>
    Private Sub GridView_EndGrouping(sender As Object, e As EventArgs) Handles GridView.EndGrouping
        Try
            RaiseEvent GridLayoutChanged(Me, False)
        Catch ex As Exception

        End Try
    End Sub


#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Closes and disposes only pivot windows that are hidden, which is the state a user close
    ''' leaves them in; visible ones stay open.
    ''' </summary>
    Private Sub DataGridControl_Disposed()
        Try

            If m_PivotGrids IsNot Nothing Then
                For Each g In m_PivotGrids
                    If g IsNot Nothing AndAlso Not g.Visible Then
                        g.Close()
                        g.Dispose()
                    End If
                Next
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
        End Try
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeated Dispose calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                DataGridControl_Disposed()
                If GridControl IsNot Nothing Then
                    ' Unhooks this helper's handlers from every GridView the control holds, detail
                    ' views included, since RegisterViewEventHandlers attached them to each
                    ' registered view.
                    For Each bv As BaseView In GridControl.Views
                        Dim v As GridView = TryCast(bv, GridView)
                        If v IsNot Nothing Then
                            ' Added twice in RegisterViewEventHandlers, so removed twice.
                            RemoveHandler v.CustomDrawRowIndicator, AddressOf gridView1_CustomDrawRowIndicator
                            RemoveHandler v.CustomDrawRowIndicator, AddressOf gridView1_CustomDrawRowIndicator
                            RemoveHandler v.KeyDown, AddressOf GridView1_KeyDown
                            RemoveHandler v.DoubleClick, AddressOf GridView1_DoubleClick
                            RemoveHandler v.PopupMenuShowing, AddressOf GridView1_PopupMenuShowing
                            RemoveHandler v.MouseDown, AddressOf GridView1_MouseDown
                            RemoveHandler v.CustomScrollAnnotation, AddressOf GridView1_CustomScrollAnnotation
                            RemoveHandler v.RowStyle, AddressOf GridView1_RowStyle
                            If m_frmFilterHistory IsNot Nothing Then
                                RemoveHandler v.ColumnFilterChanged, AddressOf m_frmFilterHistory.GridView_ColumnFilterChangedHandler
                            End If
                            RemoveHandler v.MouseUp, AddressOf Me.View_MouseUp
                        End If
                    Next
                End If
                ' Only a form this helper created is disposed; either way the reference is
                ' dropped.
                If m_frmFilterHistory IsNot Nothing AndAlso m_OwnsFilterHistory Then m_frmFilterHistory.Dispose()
                m_frmFilterHistory = Nothing
                ' Unhooks the Handles GridView.* and GridControl.* handlers.
                GridView = Nothing
                GridControl = Nothing
            End If
            disposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
