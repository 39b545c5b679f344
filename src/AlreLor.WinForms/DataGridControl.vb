' Wraps a DevExpress GridControl so one host control can bind a DataTable, DataSet or other list,
' give every grid view it registers the same default options, and run a large set of toolbar and
' context-menu commands. Nearly every member acts on ActiveView, the focused GridView, so a
' command follows focus. ExecuteCommand is the central dispatcher, reached from toolbar command
' strings, the row-indicator menu and the cell menu. Row bookmarks and colored marks live in
' m_BookmarkRowColors, keyed by view, then color, and holding data-source row indices; the row
' style, indicator and scroll-annotation handlers read that map when painting. Layouts round-trip
' as Base64 strings, and layout changes raise GridLayoutChanged so the host can store them.
Imports System.ComponentModel
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Utils
Imports AlreLor.ApplicationBuildingBlocksVB
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraGrid
Imports DevExpress.XtraCharts
Imports DevExpress.Utils.Svg
Imports AlreLor.WinForms.Misc
Imports AlreLor.Extensions.StringExtensions
Imports AlreLor.ServiceProviders
Imports AlreLor.Services.UI
Imports AlreLor.Utilities
Imports AlreLor.Services
Imports AlreLor.WinForms.XtraGridHelpers
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraEditors.Repository
Public Class DataGridControl
    ''' <summary>
    ''' bClearLayout is True only when raised from ClearLayout. It is False when raised after a
    ''' calculated-field edit, conditional formatting, a column move or the end of grouping, so a
    ''' host can tell a reset from an ordinary change.
    ''' </summary>
    Public Event GridLayoutChanged(sender As Object, bClearLayout As Boolean)
    ''' <summary>
    ''' Raised with the newly focused view when focus moves between views, and with ActiveView after
    ''' each string-dispatched toolbar command, so a host toolbar can re-read check states.
    ''' </summary>
    Public Event UpdateToolbarCommands(sender As Object)
    ''' <summary>
    ''' Raised after the built-in toolbar items have been imported and their check states set, so a
    ''' handler can add or change items before the menu is shown.
    ''' </summary>
    Public Event CreateRowIndicatorContextMenuEvent(sender As DataGridControl, menu As DXPopupMenu, rowHandle As Integer)

    ''' <summary>
    ''' Each extension gets its own temporary export in OpenShareDialogBox through Save. The
    ''' extension chain in Save picks the exporter, so an extension added here without a matching
    ''' branch there is written by the plain text exporter.
    ''' </summary>
    Public Shared ReadOnly Property SupportedExportFormatsOfDataGrid As String() = {"xlsx", "txt", "xls", "csv", "pdf", "rtf", "docx", "html", "mht"}
    ''' <summary>
    ''' Backing field for frmFilterHistory; the property getter creates the window on first read.
    ''' </summary>
    Private m_frmFilterHistory As frmGridFiltersHistory = Nothing
    ''' <summary>
    ''' After designer setup, reading frmFilterHistory creates the history window, which starts
    ''' hidden and is placed 50 pixels in from the right and bottom of the primary screen's working
    ''' area. For example, a 1920x1040 working area and a 400x300 form give a location of (1470,
    ''' 690).
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        frmFilterHistory.Visible = False
        frmFilterHistory.StartPosition = FormStartPosition.Manual
        frmFilterHistory.Location = New Drawing.Point(Screen.PrimaryScreen.WorkingArea.Width - frmFilterHistory.Width - 50, Screen.PrimaryScreen.WorkingArea.Height - frmFilterHistory.Height - 50)

    End Sub

    ''' <summary>
    ''' Casts the focused view to GridView and yields Nothing when GridControl is Nothing or the
    ''' focused view is another view type. Most members use the result directly, so they rely on a
    ''' GridView having focus.
    ''' </summary>
    Public Property ActiveView() As Grid.GridView
        Get
            Return TryCast(GridControl?.FocusedView, DevExpress.XtraGrid.Views.Grid.GridView)
        End Get
        Set(ByVal value As Grid.GridView)
            ' Changing the focused view raises GridControl.FocusedViewChanged, which in turn
            ' raises UpdateToolbarCommands.
            Me.GridControl.FocusedView = value
        End Set
    End Property

    ''' <summary>
    ''' RegisterViewEventHandlers wires ColumnFilterChanged to the instance current at that moment,
    ''' so assigning a new window here does not move handlers already attached to views.
    ''' </summary>
    Public Property frmFilterHistory As frmGridFiltersHistory
        Get
            If m_frmFilterHistory Is Nothing Then
                m_frmFilterHistory = New frmGridFiltersHistory()
            End If
            Return m_frmFilterHistory
        End Get
        Set(value As frmGridFiltersHistory)
            m_frmFilterHistory = value
        End Set
    End Property
    ''' <summary>
    ''' Map of view to color to data-source row indices, not row handles, so a mark stays on the
    ''' same data row when sorting or filtering reorders rows. Color.Transparent is the plain
    ''' bookmark; other colors are the error, warning, question and success marks. The toggle
    ''' methods remove a row from the other colors before toggling it, so a row normally sits in at
    ''' most one color set.
    ''' </summary>
    Public m_BookmarkRowColors As New Dictionary(Of DevExpress.XtraGrid.Views.Grid.GridView, Dictionary(Of System.Drawing.Color, HashSet(Of Integer)))()
    ''' <summary>
    ''' When True, CleanDataSourceMemory clears and disposes the previous DataSet or DataTable, both
    ''' when a different source is assigned and when this control is disposed. Set it to False when
    ''' the caller still needs that data.
    ''' </summary>
    Public Property DisposeDataSource As Boolean = True

    ''' <summary>
    ''' Name of the grid column shown in the properties window when DataSource was assigned. The
    ''' GridLayout setter uses it to show the column with the same Name again after a layout restore
    ''' has rebuilt the columns.
    ''' </summary>
    Private m_tmpSelectdGridColumNameForPropertiesWindow As String = ""
    ''' <summary>
    ''' Creates and stores an empty color map for ActiveView on first read. Reading it therefore
    ''' adds an entry to m_BookmarkRowColors, which makes that map's Count nonzero, so the painting
    ''' handlers no longer take their early exit.
    ''' </summary>
    Public ReadOnly Property BookmarkRowColors As Dictionary(Of System.Drawing.Color, HashSet(Of Integer))
        Get
            If Not m_BookmarkRowColors.ContainsKey(ActiveView) Then
                m_BookmarkRowColors(ActiveView) = New Dictionary(Of System.Drawing.Color, HashSet(Of Integer))
            End If
            Return m_BookmarkRowColors(ActiveView)
        End Get
    End Property

    ''' <summary>
    ''' Grids start non-editable. The flag reaches views through SetEditMode in FormLoad,
    ''' RegisterView and the ReadOnly setter.
    ''' </summary>
    Private m_ReadOnly As Boolean = True

    ''' <summary>
    ''' Maps a Boolean onto DefaultBoolean. Only an explicit True reads as True, so a view still at
    ''' Default reports False here.
    ''' </summary>
    Public Property CopyWithHeaders As Boolean
        Get
            Return ActiveView.OptionsClipboard.CopyColumnHeaders = DevExpress.Utils.DefaultBoolean.True
        End Get
        Set(value As Boolean)
            ActiveView.OptionsClipboard.CopyColumnHeaders = If(value, DevExpress.Utils.DefaultBoolean.True, DevExpress.Utils.DefaultBoolean.False)
        End Set
    End Property

    ''' <summary>
    ''' Reads True only for the Formatted mode. Setting False always writes PlainText, whatever mode
    ''' was there before.
    ''' </summary>
    Public Property CopyFormatted As Boolean
        Get
            Return ActiveView.OptionsClipboard.ClipboardMode = DevExpress.Export.ClipboardMode.Formatted
        End Get
        Set(value As Boolean)
            ActiveView.OptionsClipboard.ClipboardMode = If(value, DevExpress.Export.ClipboardMode.Formatted, DevExpress.Export.ClipboardMode.PlainText)
        End Set
    End Property

    ''' <summary>
    ''' Backed by OptionsPrint.PrintSelectedRowsOnly, which restricts printing and export of the
    ''' active view to the selected rows.
    ''' </summary>
    Public Property SaveSelectionOnly As Boolean
        Get
            Return ActiveView.OptionsPrint.PrintSelectedRowsOnly
        End Get
        Set(value As Boolean)
            ActiveView.OptionsPrint.PrintSelectedRowsOnly = value
        End Set
    End Property

    ''' <summary>
    ''' The getter checks only custom annotations, but the setter switches all four annotation kinds
    ''' together. Bookmark marks, error marks, the focused row and selected rows on the scrollbar
    ''' therefore turn on or off as a group.
    ''' </summary>
    Public Property ShowScrollBarsAnnotations As Boolean
        Get
            Return ActiveView.OptionsScrollAnnotations.ShowCustomAnnotations = DevExpress.Utils.DefaultBoolean.True
        End Get
        Set(value As Boolean)
            If value Then
                ActiveView.OptionsScrollAnnotations.ShowCustomAnnotations = DevExpress.Utils.DefaultBoolean.True
                ActiveView.OptionsScrollAnnotations.ShowErrors = DevExpress.Utils.DefaultBoolean.True
                ActiveView.OptionsScrollAnnotations.ShowFocusedRow = DevExpress.Utils.DefaultBoolean.True
                ActiveView.OptionsScrollAnnotations.ShowSelectedRows = DevExpress.Utils.DefaultBoolean.True
            Else
                ActiveView.OptionsScrollAnnotations.ShowCustomAnnotations = DevExpress.Utils.DefaultBoolean.False
                ActiveView.OptionsScrollAnnotations.ShowErrors = DevExpress.Utils.DefaultBoolean.False
                ActiveView.OptionsScrollAnnotations.ShowFocusedRow = DevExpress.Utils.DefaultBoolean.False
                ActiveView.OptionsScrollAnnotations.ShowSelectedRows = DevExpress.Utils.DefaultBoolean.False
            End If
        End Set
    End Property

    ''' <summary>
    ''' The view caption also serves as the base file name for SaveAs, sharing and e-mail, and it
    ''' appears in pivot window titles.
    ''' </summary>
    Public Property Caption As String
        Get
            Return ActiveView.ViewCaption
        End Get
        Set(value As String)
            ActiveView.ViewCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Steps run in a fixed order: the old source is cleaned, the column selected in the properties
    ''' window is remembered, the new value is bound according to its type, and open pivot windows
    ''' are reloaded. A DataTable binds and re-registers the main GridView. A DataSet binds with an
    ''' empty DataMember and expands master row 0. Any other value is bound as it is, without
    ''' re-registration.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public WriteOnly Property DataSource As Object
        Set(ByVal value As Object)
            ' The reference check skips cleanup when the same object is assigned again; otherwise
            ' CleanDataSourceMemory would empty and dispose the data that is about to be rebound.
            If value IsNot Me.GridControl?.DataSource Then
                CleanDataSourceMemory()
            End If
            ' Resetting first means a name from an earlier binding is never reused when the
            ' properties window now shows something other than a grid column.
            m_tmpSelectdGridColumNameForPropertiesWindow = Nothing
            If GlobalProperties.AppForms?.PropertiesObject IsNot Nothing AndAlso TypeOf GlobalProperties.AppForms?.PropertiesObject Is GridColumn Then
                Me.m_tmpSelectdGridColumNameForPropertiesWindow = DirectCast(GlobalProperties.AppForms?.PropertiesObject, GridColumn).Name
            End If

            If TypeOf value Is DataTable Then
                Dim dt As DataTable = CType(value, DataTable)
                Me.GridControl.DataSource = dt
                Me.RegisterView(Me.GridView)
            ElseIf TypeOf value Is DataSet Then
                Dim ds As DataSet = CType(value, DataSet)
                Me.GridControl.DataSource = ds
                Me.GridControl.DataMember = ""
                ' Expands the first master row of the focused view, so its detail rows are open
                ' right after the DataSet is bound.
                Me.ActiveView.ExpandMasterRow(0)
            Else
                Me.GridControl.DataSource = value
            End If

            ' Every pivot window opened through ShowPivotGrid is reloaded from the newly bound
            ' source, so pivots keep showing the grid's current data.
            If Me.m_PivotGrids IsNot Nothing Then
                For Each pgrid In Me.m_PivotGrids
                    pgrid.LoadData(Me.GridControl.DataSource)
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Before saving, the layout options are set so that appearance, format rules and all view and
    ''' column options are stored. On load, data fields missing from the layout are added and
    ''' layout-only columns are kept. LayoutVersion is stamped with the application name and
    ''' version. The stream is returned as Base64, where every 3 bytes become 4 characters.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property GridLayout As String
        Get
            Me.ActiveView.OptionsLayout.LayoutVersion = GlobalProperties.AppContext.ApplicationNameAndVersion

            Me.ActiveView.OptionsLayout.StoreAppearance = True
            Me.ActiveView.OptionsLayout.StoreFormatRules = True
            Me.ActiveView.OptionsLayout.StoreAllOptions = True
            Me.ActiveView.OptionsLayout.Columns.StoreAppearance = True
            Me.ActiveView.OptionsLayout.Columns.StoreAllOptions = True
            Me.ActiveView.OptionsLayout.Columns.AddNewColumns = True
            Me.ActiveView.OptionsLayout.Columns.RemoveOldColumns = False

            Dim ms As New System.IO.MemoryStream()
            Me.ActiveView.SaveLayoutToStream(ms)
            Return System.Convert.ToBase64String(ms.ToArray())
        End Get
        Set(ByVal value As String)
            ' An empty string rebuilds the columns from the data source. Any other value is
            ' Base64-decoded, restored with the same options as the getter, and then reconciled
            ' with the current data source's fields. Any exception, invalid Base64 included, goes
            ' to HandleDebugException and does not propagate to the caller.
            Try
                If value = "" Then
                    Me.ActiveView.PopulateColumns()
                Else
                    Me.ActiveView.OptionsLayout.LayoutVersion = GlobalProperties.AppContext.ApplicationNameAndVersion

                    Me.ActiveView.OptionsLayout.StoreAppearance = True
                    Me.ActiveView.OptionsLayout.StoreFormatRules = True
                    Me.ActiveView.OptionsLayout.StoreAllOptions = True
                    Me.ActiveView.OptionsLayout.Columns.StoreAppearance = True
                    Me.ActiveView.OptionsLayout.Columns.StoreAllOptions = True
                    Me.ActiveView.OptionsLayout.Columns.AddNewColumns = True
                    Me.ActiveView.OptionsLayout.Columns.RemoveOldColumns = False

                    Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream(System.Convert.FromBase64String(value))
                    ms.Seek(0, System.IO.SeekOrigin.Begin)
                    Me.ActiveView.RestoreLayoutFromStream(ms)

                    ' Turned on again after the restore because StoreAllOptions brings back menu
                    ' options from the saved layout, which could otherwise hide these items.
                    Me.ActiveView.OptionsMenu.ShowConditionalFormattingItem = True
                    Me.ActiveView.OptionsMenu.ShowGroupSummaryEditorItem = True

                    ' Adds a bound column for each property of the source's items that has no
                    ' column with that field name. For example, a layout saved with A and B over
                    ' data with A, B and C gains a column C.
                    Dim pdc = ListBindingHelper.GetListItemProperties(Me.GridControl.DataSource)
                    For i = 0 To pdc.Count - 1
                        If Not Me.ActiveView.Columns.ColumnByFieldName(pdc(i).Name) Is Nothing Then Continue For
                        Me.ActiveView.Columns.AddField(pdc(i).Name).UnboundType = DevExpress.Data.UnboundColumnType.Bound
                    Next

                    Dim unboundColumnsFound As Integer = 0
                    ' Columns whose field no longer exists in the data are split: bound ones are
                    ' removed, while unbound (calculated) ones stay because they never came from
                    ' the source. For example, a layout with A, B and Calc1 over data with A and C
                    ' loses B and keeps Calc1.
                    Dim deletedColumns As List(Of GridColumn) = (From ic In Me.ActiveView.Columns Where pdc(ic.FieldName) Is Nothing).ToList()
                    deletedColumns.ForEach(Sub(c)
                                               If c.UnboundType = DevExpress.Data.UnboundColumnType.Bound Then
                                                   Me.ActiveView.Columns.Remove(c)
                                               Else
                                                   unboundColumnsFound += 1
                                               End If
                                           End Sub)
                    deletedColumns.Clear()
                    ' If any column is hidden after the restore, an alert is shown whose click
                    ' action opens the Column Chooser for the active view.
                    If Me.ActiveView.VisibleColumns.Count < Me.ActiveView.Columns.Count Then
                        ServiceProviders.Instance.GetProvider(Of IAlertNotfications).ShowAlertInformationInfo("There are hidden fields after restoring layout. You can simply clear layout to reload all data fields or click here to open Column Chooser to arrange columns manually.", 4, Sub()
                                                                                                                                                                                                                                                Me.ActiveView.ShowCustomization()
                                                                                                                                                                                                                                            End Sub)
                    End If

                    Try
                        ' Shows the same column in the properties window again, by Name, but only
                        ' when that window is visible and a column with that Name exists after the
                        ' restore. Its own Try reports a failure here separately.
                        If GlobalProperties.AppForms?.PropertiesWindowVisible = True AndAlso Not String.IsNullOrEmpty(Me.m_tmpSelectdGridColumNameForPropertiesWindow) AndAlso Me.ActiveView.Columns.ColumnByName(Me.m_tmpSelectdGridColumNameForPropertiesWindow) IsNot Nothing Then
                            If GlobalProperties.AppForms IsNot Nothing Then
                                GlobalProperties.AppForms.PropertiesObject = Me.ActiveView.Columns.ColumnByName(Me.m_tmpSelectdGridColumNameForPropertiesWindow)
                            End If
                        End If
                    Catch ex As Exception
                        GlobalProperties.ExceptionHandler.HandleDebugException(ex)
                    End Try

                End If
            Catch ex As Exception
                GlobalProperties.ExceptionHandler.HandleDebugException(ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the flag and applies it at once, but only to ActiveView; other views get
    ''' it when RegisterView runs for them.
    ''' </summary>
    Public Property [ReadOnly] As Boolean
        Get
            Return m_ReadOnly
        End Get
        Set(value As Boolean)
            Me.m_ReadOnly = value
            Me.SetEditMode(Me.ActiveView, Not Me.m_ReadOnly)
        End Set
    End Property

    ''' <summary>
    ''' On load, the main GridView gets its handlers and the focused view gets the current edit
    ''' mode. Failures go to HandleAppException, so loading continues.
    ''' </summary>
    Private Sub FormLoad(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Me.RegisterViewEventHandlers(Me.GridView)
            Me.SetEditMode(Me.ActiveView, Not Me.m_ReadOnly)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For Ctrl+C, when IsTrialExpired is True the key is marked handled so the grid's own copy
    ''' never runs; otherwise the method exits and the grid copies as usual. Precedence makes the
    ''' second test read as (no modifiers and F3) or (Ctrl and F), and either combination opens the
    ''' find panel.
    ''' </summary>
    Private Sub GridView1_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Control AndAlso e.KeyValue = Keys.C Then
            If GlobalProperties.AppContext.Extensions?.IsTrialExpired Then
                e.Handled = True
                Return
            End If
            Exit Sub
        ElseIf e.Modifiers = Keys.None AndAlso e.KeyValue = Keys.F3 OrElse e.Control And e.KeyValue = Keys.F Then
            Dim view As DevExpress.XtraGrid.Views.Grid.GridView = CType(sender, DevExpress.XtraGrid.Views.Grid.GridView)
            e.Handled = True
            view.ShowFindPanel()
        End If

    End Sub
    ''' <summary>
    ''' Acts only on a left-button DXMouseEventArgs. It converts the current screen mouse position
    ''' to grid coordinates and hands off to DoRowDoubleClick, an Async Sub, so this handler returns
    ''' before any preview has loaded.
    ''' </summary>
    Private Sub GridView1_DoubleClick(sender As Object, e As EventArgs)
        Dim devxArgs As DevExpress.Utils.DXMouseEventArgs = TryCast(e, DevExpress.Utils.DXMouseEventArgs)
        If devxArgs IsNot Nothing AndAlso devxArgs.Button = MouseButtons.Left Then
            Dim view As DevExpress.XtraGrid.Views.Grid.GridView = CType(sender, DevExpress.XtraGrid.Views.Grid.GridView)
            Dim p As Point = view.GridControl.PointToClient(Control.MousePosition)
            DoRowDoubleClick(view, p)
        End If
    End Sub
    ''' <summary>
    ''' Command-line template that DoRowDoubleClick runs with the clicked row's cell values filled
    ''' in. When it is empty or whitespace, a double-click shows the row preview instead.
    ''' </summary>
    Public Property DoubleClickCommandString As String = ""
    ''' <summary>
    ''' Set once the user accepts the double-click confirmation and never reset afterwards. Later
    ''' commands then run without asking for the lifetime of this control, even after
    ''' DoubleClickCommandString changes.
    ''' </summary>
    Private m_bRunDoubleClickCommand As Boolean = False
    ''' <summary>
    ''' Set once the user confirms opening a hyperlink; later links open without asking.
    ''' </summary>
    Private m_dontAskForHyperlinkOpen As Boolean = False

    ''' <summary>
    ''' Acts only on column header menus. An item captioned "Not Fixed" decides the branch: if the
    ''' menu already has one, that item just starts a new group; otherwise the fixed-style check
    ''' items and the other custom items are appended.
    ''' </summary>
    Private Sub GridView1_PopupMenuShowing(sender As Object, e As Grid.PopupMenuShowingEventArgs)
        Dim view As DevExpress.XtraGrid.Views.Grid.GridView = CType(sender, DevExpress.XtraGrid.Views.Grid.GridView)
        If e.MenuType = GridMenuType.Column Then
            Dim menu As DevExpress.XtraGrid.Menu.GridViewColumnMenu = TryCast(e.Menu, DevExpress.XtraGrid.Menu.GridViewColumnMenu)
            If menu.Column Is Nothing Then Exit Sub

            ' Hides the built-in expression item for this column; calculated fields are edited
            ' through the "Edit calculated field..." item added below instead.
            menu.Column.ShowUnboundExpressionMenu = False

            'Build FIXED LAYOUTS menu
            Dim bIsNotFixedInMenu As Boolean = True
            For visibleItemIndex = 0 To menu.Items.Count - 1
                If menu.Items(visibleItemIndex).Caption = "Not Fixed" Then
                    menu.Items(visibleItemIndex).BeginGroup = True
                    bIsNotFixedInMenu = False
                    Exit For
                End If
            Next
            ' Each item carries a MenuInfo tag with the column and command, and OnMenuClick reads
            ' that tag to act.
            If bIsNotFixedInMenu Then
                Dim mStyleNone As DXMenuCheckItem = CreateMenuCheckItem("Not Fixed", menu.Column, MenuInfo.MenuCommands.ColumnFixedNone, Nothing)
                mStyleNone.BeginGroup = True
                menu.Items.Add(mStyleNone)
                menu.Items.Add(CreateMenuCheckItem("Fixed Left", menu.Column, MenuInfo.MenuCommands.ColumnFixedLeft, Nothing))
                menu.Items.Add(CreateMenuCheckItem("Fixed Right", menu.Column, MenuInfo.MenuCommands.ColumnFixedRight, Nothing))

                Dim showHideFooter As DXMenuItem = CreateMenuItem("Show/Hide Footer", menu.Column, MenuInfo.MenuCommands.GridShowFooter, Nothing)
                showHideFooter.BeginGroup = True
                menu.Items.Add(showHideFooter)
                showHideFooter = CreateMenuItem("Show/Hide Group Footer", menu.Column, MenuInfo.MenuCommands.GridShowGroupFooter, Nothing)
                menu.Items.Add(showHideFooter)

                Dim inflesolft As DXMenuItem = CreateMenuItem("Save View As...", menu.Column, MenuInfo.MenuCommands.SaveAs, GlobalProperties.GlobalImages.GetImage16x16("SaveAs"))
                inflesolft.BeginGroup = True
                menu.Items.Add(inflesolft)

                Dim selectTableColumn As DXMenuItem = CreateMenuItem("Select Column", menu.Column, MenuInfo.MenuCommands.SelectColumn, GlobalProperties.GlobalImages.GetImage16x16("SelectTableColumn"))
                selectTableColumn.BeginGroup = True
                menu.Items.Add(selectTableColumn)
                Dim formatCells As DXMenuItem = CreateMenuItem("Format Cells...", menu.Column, MenuInfo.MenuCommands.FormatCells, GlobalProperties.GlobalImages.GetImage16x16("Scripts"))
                formatCells.BeginGroup = True
                menu.Items.Add(formatCells)
                Dim advancedCellProperties As DXMenuItem = CreateMenuItem("Advanced Column Properties", menu.Column, MenuInfo.MenuCommands.ColumnProperties, GlobalProperties.GlobalImages.GetImage16x16("formula"))
                advancedCellProperties.BeginGroup = False
                menu.Items.Add(advancedCellProperties)
                ' For a calculated column, the edit item goes to the top of the menu, and the item
                ' that was first gets BeginGroup so a separator follows the new item.
                If menu.Column.UnboundType <> DevExpress.Data.UnboundColumnType.Bound Then
                    Dim calculatedField As DXMenuItem = CreateMenuItem("Edit calculated field...", menu.Column, MenuInfo.MenuCommands.CalculatedField, GlobalProperties.GlobalImages.GetImage16x16("AddCalculatedField"))
                    calculatedField.BeginGroup = True
                    menu.Items.Insert(0, calculatedField)
                    menu.Items(1).BeginGroup = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A left click on a column's filter button selects every row or cell of the view before the
    ''' filter popup opens.
    ''' </summary>
    Private Sub GridView1_MouseDown(sender As Object, e As MouseEventArgs)
        Dim view As DevExpress.XtraGrid.Views.Grid.GridView = TryCast(sender, DevExpress.XtraGrid.Views.Grid.GridView)
        Dim hitInfo As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo = view.CalcHitInfo(e.Location)
        If hitInfo.HitTest = DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitTest.ColumnFilterButton AndAlso e.Button = MouseButtons.Left Then
            view.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Raised when the grid creates a view, for example the detail views of a DataSet. Each
    ''' GridView among them gets the same defaults, edit mode, handlers and column formatting as the
    ''' main view.
    ''' </summary>
    Private Sub GridControl_ViewRegistered(sender As Object, e As ViewOperationEventArgs) Handles GridControl.ViewRegistered
        Dim view As DevExpress.XtraGrid.Views.Grid.GridView = TryCast(e.View, DevExpress.XtraGrid.Views.Grid.GridView)
        If view IsNot Nothing Then
            RegisterView(view)
            AutoResizeAndFormatColumns(view)
        End If
    End Sub

    ''' <summary>
    ''' Colors a row when its data-source index is in any non-transparent color set. The first match
    ''' sets the back color and white text, with HighPriority so it wins over the selection and
    ''' focus styles. Transparent bookmarks are skipped here and show only as the indicator icon.
    ''' </summary>
    Private Sub GridView1_RowStyle(sender As Object, e As RowStyleEventArgs)
        ' A quick exit when no view has any entry in the map yet.
        If m_BookmarkRowColors?.Count = 0 Then Exit Sub

        Dim view As DevExpress.XtraGrid.Views.Grid.GridView = TryCast(sender, DevExpress.XtraGrid.Views.Grid.GridView)
        If view Is Nothing Then Return
        If Not m_BookmarkRowColors.ContainsKey(view) Then
            Return
        End If

        Dim rowhandles As Dictionary(Of System.Drawing.Color, HashSet(Of Integer)) = m_BookmarkRowColors(view)
        For Each kvp In rowhandles
            If kvp.Key = System.Drawing.Color.Transparent Then
                Continue For
            End If

            If kvp.Value.Contains(view.GetDataSourceRowIndex(e.RowHandle)) Then
                e.HighPriority = True
                e.Appearance.BackColor = kvp.Key
                e.Appearance.ForeColor = DevExpress.LookAndFeel.DXSkinColors.IconColors.White
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the whole annotation list on each call from this view's color map. Stored
    ''' data-source indices go back through GetRowHandle to the rows' current handles. Plain
    ''' bookmarks, stored as Transparent, are drawn in the skin's BlackSkinColor so their scrollbar
    ''' mark stays visible.
    ''' </summary>
    Private Sub GridView1_CustomScrollAnnotation(sender As Object, e As DevExpress.XtraGrid.Views.Grid.GridCustomScrollAnnotationsEventArgs)
        If m_BookmarkRowColors?.Count = 0 Then Exit Sub

        Dim Grid As DevExpress.XtraGrid.Views.Grid.GridView = TryCast(sender, DevExpress.XtraGrid.Views.Grid.GridView)
        If Grid Is Nothing OrElse Not m_BookmarkRowColors.ContainsKey(Grid) Then Exit Sub

        e.Annotations = New List(Of DevExpress.XtraGrid.Views.Grid.GridScrollAnnotationInfo)()
        For Each kvp In m_BookmarkRowColors(Grid)
            Dim AnnotationColor As Drawing.Color = kvp.Key
            If AnnotationColor = System.Drawing.Color.Transparent Then AnnotationColor = SkinHelpers.Instance.BlackSkinColor
            For Each rhandle In kvp.Value
                Dim AnnotationGridRowHandle As Integer = Grid.GetRowHandle(rhandle)
                Dim annotation As DevExpress.XtraGrid.Views.Grid.GridScrollAnnotationInfo = New DevExpress.XtraGrid.Views.Grid.GridScrollAnnotationInfo() With {
                    .Color = AnnotationColor,
                    .RowHandle = AnnotationGridRowHandle
                }
                e.Annotations.Add(annotation)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Two stages, each with its own swallowed exceptions so painting is never interrupted. The
    ''' first writes a 1-based row number with the current culture's group separator into the
    ''' indicator, for example handle 1233 shown as "1,234", and clears the default image. Group and
    ''' other negative handles get blank text. The second stage draws the bookmark icon.
    ''' </summary>
    Private Sub gridView1_CustomDrawRowIndicator(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Grid.RowIndicatorCustomDrawEventArgs)
        Try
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

        Try
            ' Plain-bookmarked data rows get default painting first, then a 12x12 bookmark icon
            ' aligned middle-right in the indicator. Handled then stops the grid from painting
            ' over it.
            If e.RowHandle >= 0 Then
                If m_BookmarkRowColors?.Count = 0 Then
                    Return
                End If
                Dim view As DevExpress.XtraGrid.Views.Grid.GridView = TryCast(sender, DevExpress.XtraGrid.Views.Grid.GridView)
                If view Is Nothing Then
                    Return
                End If
                If e.Info.ImageIndex = 6 OrElse e.Info.ImageIndex = 7 Then
                    e.Info.ImageIndex = If(e.RowHandle = view.FocusedRowHandle, 0, -1)
                End If
                If Not IsRowBookamrked(view, e.RowHandle) Then
                    Return
                End If
                e.DefaultDraw()
                Dim img As Drawing.Image = GlobalProperties.GlobalImages.GetSvgImage("Actions_Bookmark", 12, 12)
                Dim bounds As Drawing.Rectangle = DevExpress.Utils.PlacementHelper.Arrange(img.Size, e.Bounds, System.Drawing.ContentAlignment.MiddleRight)
                e.Cache.DrawImageUnscaled(img, bounds)
                e.Handled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Passes the newly focused view, not ActiveView, to UpdateToolbarCommands subscribers. Their
    ''' exceptions are swallowed.
    ''' </summary>
    Private Sub GridControl_FocusedViewChanged(sender As Object, e As ViewFocusEventArgs) Handles GridControl.FocusedViewChanged
        Try
            RaiseEvent UpdateToolbarCommands(e.View)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Each handler is removed before it is added, so calling this several times for the same view
    ''' (from FormLoad, RegisterView, or the DataSource setter with a DataTable) leaves exactly one
    ''' subscription per event. Removing a handler that is not attached does nothing in VB.
    ''' </summary>
    Protected Overridable Sub RegisterViewEventHandlers(v As DevExpress.XtraGrid.Views.Grid.GridView)
        RemoveHandler v.CustomDrawRowIndicator, AddressOf gridView1_CustomDrawRowIndicator
        RemoveHandler v.KeyDown, AddressOf GridView1_KeyDown
        RemoveHandler v.DoubleClick, AddressOf GridView1_DoubleClick
        RemoveHandler v.PopupMenuShowing, AddressOf GridView1_PopupMenuShowing
        RemoveHandler v.MouseDown, AddressOf GridView1_MouseDown
        RemoveHandler v.CustomScrollAnnotation, AddressOf GridView1_CustomScrollAnnotation
        RemoveHandler v.CustomDrawRowIndicator, AddressOf gridView1_CustomDrawRowIndicator
        RemoveHandler v.RowStyle, AddressOf GridView1_RowStyle

        ' Filter changes in every registered view are recorded in the one shared history window
        ' instance.
        RemoveHandler v.ColumnFilterChanged, AddressOf frmFilterHistory.GridView_ColumnFilterChangedHandler
        RemoveHandler v.MouseUp, AddressOf View_MouseUp

        AddHandler v.CustomDrawRowIndicator, AddressOf gridView1_CustomDrawRowIndicator
        AddHandler v.KeyDown, AddressOf GridView1_KeyDown
        AddHandler v.DoubleClick, AddressOf GridView1_DoubleClick
        AddHandler v.PopupMenuShowing, AddressOf GridView1_PopupMenuShowing
        AddHandler v.MouseDown, AddressOf GridView1_MouseDown
        AddHandler v.CustomScrollAnnotation, AddressOf GridView1_CustomScrollAnnotation
        AddHandler v.CustomDrawRowIndicator, AddressOf gridView1_CustomDrawRowIndicator
        AddHandler v.RowStyle, AddressOf GridView1_RowStyle

        AddHandler v.ColumnFilterChanged, AddressOf frmFilterHistory.GridView_ColumnFilterChangedHandler
        AddHandler v.MouseUp, AddressOf View_MouseUp
    End Sub

    ''' <summary>
    ''' Pivot windows opened by ShowPivotGrid; Nothing until the first opens. They are reloaded when
    ''' DataSource changes, and hidden ones are closed when this control is disposed.
    ''' </summary>
    Private m_PivotGrids As List(Of frmPivotGrid) = Nothing

    ''' <summary>
    ''' Every ToolbarCommands member has a case here. Any exception, including the
    ''' NotImplementedException for an unknown value, goes to HandleAppException, so no exception
    ''' leaves this method. The global exception stack is cleared first, so it starts empty for each
    ''' command.
    ''' </summary>
    Public Sub ExecuteCommand(cmd As ToolbarCommands)
        Try
            GlobalExcStackReportingException.GlobalExceptionStackService?.Exceptions.Clear()

            Select Case cmd
                Case ToolbarCommands.CopyHeaders
                    CopyWithHeaders = Not CopyWithHeaders
                Case ToolbarCommands.CopyFormatted
                    CopyFormatted = Not CopyFormatted
                Case ToolbarCommands.SaveSelectionOnly
                    SaveSelectionOnly = Not SaveSelectionOnly
                Case ToolbarCommands.ConditionalFormatting
                    ConditionalFormating()
                Case ToolbarCommands.AddCalculatedField
                    EditCalculatedColumn(Me.ActiveView.FocusedColumn)
                Case ToolbarCommands.Properties
                    If GlobalProperties.AppForms IsNot Nothing Then
                        GlobalProperties.AppForms.PropertiesObject = Me.ActiveView
                    End If
                Case ToolbarCommands.ColumnChooser
                    ActiveView.ShowCustomization()
                ' BeginUpdate and BeginDataUpdate batch the changes, and the Finally calls
                ' EndDataUpdate and EndUpdate so the view never stays locked after a failure.
                Case ToolbarCommands.ShowAllColumns
                    Try
                        ActiveView.BeginUpdate()
                        ActiveView.BeginDataUpdate()
                        For Each col As GridColumn In ActiveView?.Columns
                            col.Visible = True
                        Next
                    Finally
                        ActiveView.EndDataUpdate()
                        ActiveView.EndUpdate()
                    End Try
                ' Hides each visible column whose value is Nothing, DBNull or whitespace text in
                ' every row from 0 to RowCount - 1. Rows that are not backed by a DataRow return
                ' Nothing and count as empty. For example, a column holding Nothing, "" and "  "
                ' is hidden, while one holding "x" stays.
                Case ToolbarCommands.HideEmptyColumns
                    Try
                        ActiveView.BeginUpdate()
                        ActiveView.BeginDataUpdate()
                        For Each col As GridColumn In ActiveView?.Columns
                            If col.Visible = False Then Continue For
                            Dim allValuesAreNullOrEmptry As Boolean = True
                            For i = 0 To ActiveView.RowCount - 1
                                Dim r As DataRow = ActiveView.GetDataRow(i)
                                If r Is Nothing OrElse r.IsNull(col.FieldName) Then Continue For
                                If Not String.IsNullOrWhiteSpace(r(col.FieldName)?.ToString()) Then
                                    allValuesAreNullOrEmptry = False
                                    Exit For
                                End If
                            Next
                            If allValuesAreNullOrEmptry Then
                                col.Visible = False
                            End If
                        Next
                    Finally
                        ActiveView.EndDataUpdate()
                        ActiveView.EndUpdate()
                    End Try
                Case ToolbarCommands.PivotGrid
                    Me.ShowPivotGrid()

                ' Makes the view editable in popup edit-form mode only long enough to show the
                ' form; the Finally puts the previous Editable and EditingMode values back.
                Case ToolbarCommands.EditForm
                    Dim oldEditState As Boolean, oldEditingMode As Grid.GridEditingMode
                    oldEditState = ActiveView.OptionsBehavior.Editable
                    oldEditingMode = ActiveView.OptionsBehavior.EditingMode
                    Try
                        ActiveView.OptionsBehavior.Editable = True
                        ActiveView.OptionsBehavior.EditingMode = Grid.GridEditingMode.EditFormInplaceHideCurrentRow
                        ActiveView.ShowPopupEditForm()
                    Finally
                        ActiveView.OptionsBehavior.Editable = oldEditState
                        ActiveView.OptionsBehavior.EditingMode = oldEditingMode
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
                ' Shows or hides the shared filter history window and focuses it when it becomes
                ' visible.
                Case ToolbarCommands.FilterHistory
                    frmFilterHistory.Visible = Not frmFilterHistory.Visible
                    If frmFilterHistory.Visible Then
                        frmFilterHistory.Focus()
                    End If
                Case ToolbarCommands.FilterPrevious
                    frmFilterHistory.PreviousFilter()
                Case ToolbarCommands.FilterNext
                    frmFilterHistory.NextFilter()
                ' Copy follows the current header and formatting settings; the four cases below
                ' pass explicit choices instead.
                Case ToolbarCommands.Copy
                    CopySelectionToClipboard()
                Case ToolbarCommands.CopyWithHeaders
                    CopySelectionToClipboard(True, False)
                Case ToolbarCommands.CopyWithoutHeaders
                    CopySelectionToClipboard(False, False)
                Case ToolbarCommands.CopyFormattedWithHeaders
                    CopySelectionToClipboard(True, True)
                Case ToolbarCommands.CopyFormattedWithoutHeaders
                    CopySelectionToClipboard(False, True)
                ' Switches between Search, which highlights matches and keeps other rows, and
                ' Filter, which hides them. Any behavior other than Search switches to Search
                ' first.
                Case ToolbarCommands.FindBehiveInSearchMode
                    If (ActiveView.OptionsFind.Behavior <> DevExpress.XtraEditors.FindPanelBehavior.Search) Then
                        ActiveView.OptionsFind.Behavior = DevExpress.XtraEditors.FindPanelBehavior.Search
                    Else
                        ActiveView.OptionsFind.Behavior = DevExpress.XtraEditors.FindPanelBehavior.Filter
                    End If
                ' Turning check-box selection on also forces MultiSelect. Turning it off always
                ' lands on CellSelect, not on the previous mode.
                Case ToolbarCommands.CheckBoxSelection
                    If ActiveView.OptionsSelection.MultiSelectMode <> DevExpress.XtraGrid.Views.Grid.GridMultiSelectMode.CheckBoxRowSelect Then
                        ActiveView.OptionsSelection.MultiSelect = True
                        ActiveView.OptionsSelection.MultiSelectMode = Grid.GridMultiSelectMode.CheckBoxRowSelect
                    Else
                        ActiveView.OptionsSelection.MultiSelectMode = Grid.GridMultiSelectMode.CellSelect
                    End If
                ' Toggles between CellSelect and RowSelect; from CheckBoxRowSelect it switches to
                ' CellSelect.
                Case ToolbarCommands.CellSelection
                    If ActiveView.OptionsSelection.MultiSelectMode <> DevExpress.XtraGrid.Views.Grid.GridMultiSelectMode.CellSelect Then
                        ActiveView.OptionsSelection.MultiSelectMode = Grid.GridMultiSelectMode.CellSelect
                    Else
                        ActiveView.OptionsSelection.MultiSelectMode = Grid.GridMultiSelectMode.RowSelect
                    End If
                Case ToolbarCommands.SingleRowSelection
                    ActiveView.OptionsSelection.MultiSelect = Not ActiveView.OptionsSelection.MultiSelect
                ' MultiSelect is forced on first so that SelectAll can select the whole set.
                Case ToolbarCommands.SelectAll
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

                ' The data is refreshed from the source before the layout reset.
                Case ToolbarCommands.ClearLayout
                    Me.ActiveView.RefreshData()
                    ClearLayout()
                Case ToolbarCommands.ColumnHeaders
                    Me.ActiveView.OptionsView.ShowColumnHeaders = Not Me.ActiveView.OptionsView.ShowColumnHeaders
                Case ToolbarCommands.Footer
                    Me.ActiveView.OptionsView.ShowFooter = Not Me.ActiveView.OptionsView.ShowFooter
                Case ToolbarCommands.GroupFooter
                    Me.ActiveView.OptionsView.GroupFooterShowMode = If(Me.ActiveView.OptionsView.GroupFooterShowMode = DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.Hidden, DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.VisibleAlways, DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.Hidden)
                ' Acts on the shared repository item named "textMultilineEdit". When it is
                ' missing, Exit Sub leaves ExecuteCommand with nothing changed.
                Case ToolbarCommands.TruncateLargeText
                    Dim te As RepositoryItemMultiLineButtonEdit = CType(Me.ActiveView.GridControl.RepositoryItems.Item("textMultilineEdit"), RepositoryItemMultiLineButtonEdit)
                    If te Is Nothing Then Exit Sub
                    te.TruncateText = Not te.TruncateText
                Case ToolbarCommands.HighlightCellText
                    Dim te As RepositoryItemMultiLineButtonEdit = CType(Me.ActiveView.GridControl.RepositoryItems.Item("textMultilineEdit"), RepositoryItemMultiLineButtonEdit)
                    If te Is Nothing Then Exit Sub
                    te.HighlightCellText = Not te.HighlightCellText
                Case ToolbarCommands.RowIndicator
                    Me.ActiveView.OptionsView.ShowIndicator = Not Me.ActiveView.OptionsView.ShowIndicator
                Case ToolbarCommands.GroupedColumns
                    Me.ActiveView.OptionsView.ShowGroupedColumns = Not Me.ActiveView.OptionsView.ShowGroupedColumns
                ' Odd and even row shading each flip on their own, and the print flags are copied
                ' from the view flags so print output matches the screen. Starting from the
                ' defaults (view both True, print even False and odd True), one toggle leaves all
                ' four False.
                Case ToolbarCommands.OddEvenRow
                    Me.ActiveView.OptionsView.EnableAppearanceOddRow = Not Me.ActiveView.OptionsView.EnableAppearanceOddRow
                    Me.ActiveView.OptionsView.EnableAppearanceEvenRow = Not Me.ActiveView.OptionsView.EnableAppearanceEvenRow
                    Me.ActiveView.OptionsPrint.EnableAppearanceOddRow = Me.ActiveView.OptionsView.EnableAppearanceOddRow
                    Me.ActiveView.OptionsPrint.EnableAppearanceEvenRow = Me.ActiveView.OptionsView.EnableAppearanceEvenRow
                Case ToolbarCommands.HorizontalLines
                    ' Default counts as shown, so the first toggle from Default hides the lines.
                    ' This matches UpdateMenuStates, which checks the item for anything but False.
                    If Me.ActiveView.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.Default OrElse Me.ActiveView.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.True Then
                        Me.ActiveView.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.False
                    Else
                        Me.ActiveView.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.True
                    End If
                Case ToolbarCommands.VerticalLines
                    If Me.ActiveView.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.Default OrElse Me.ActiveView.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.True Then
                        Me.ActiveView.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.False
                    Else
                        Me.ActiveView.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.True
                    End If
                Case ToolbarCommands.ScrollBarAnnotations
                    Me.ShowScrollBarsAnnotations = Not Me.ShowScrollBarsAnnotations

                Case ToolbarCommands.EditMode
                    Me.ReadOnly = Not Me.ReadOnly
                Case ToolbarCommands.CellMerge
                    Me.ActiveView.OptionsView.AllowCellMerge = Not Me.ActiveView.OptionsView.AllowCellMerge

                Case ToolbarCommands.ColumnAutoWidth
                    Me.ActiveView.OptionsView.ColumnAutoWidth = Not Me.ActiveView.OptionsView.ColumnAutoWidth
                Case ToolbarCommands.RowAutoHeight
                    Me.ActiveView.OptionsView.RowAutoHeight = Not Me.ActiveView.OptionsView.RowAutoHeight

                Case ToolbarCommands.ToggleBookmarks
                    ToggleBookmarkSelection()
                Case ToolbarCommands.NextBookmark
                    ' Exits when the active view's map has no color entries. Navigation covers
                    ' every custom annotation, so colored marks are visited as well as plain
                    ' bookmarks.
                    If Me.BookmarkRowColors Is Nothing OrElse Me.BookmarkRowColors.Count <= 0 Then
                        Exit Sub
                    End If
                    Me.ActiveView.MoveToNextScrollAnnotation(DevExpress.XtraEditors.Annotations.ScrollAnnotationKind.Custom)
                Case ToolbarCommands.PreviousBookmark
                    If Me.BookmarkRowColors Is Nothing OrElse Me.BookmarkRowColors.Count <= 0 Then
                        Exit Sub
                    End If
                    Me.ActiveView.MoveToPrevScrollAnnotation(DevExpress.XtraEditors.Annotations.ScrollAnnotationKind.Custom)
                Case ToolbarCommands.ClearBookmarks
                    ClearBookmarks()


                Case ToolbarCommands.MarkError
                    ' Each mark toggles the selected rows, or the focused row, in the given skin
                    ' color; marking a row a second time with the same color removes the mark.
                    ToggleSelectedRowsColor(SkinHelpers.Instance.ErrorColor)
                Case ToolbarCommands.MarkWarning
                    ToggleSelectedRowsColor(SkinHelpers.Instance.WarningColor)
                Case ToolbarCommands.MarkQuestion
                    ToggleSelectedRowsColor(SkinHelpers.Instance.QuestionColor)
                Case ToolbarCommands.MarkSuccess
                    ToggleSelectedRowsColor(SkinHelpers.Instance.SuccessColor)

                Case ToolbarCommands.DoubleClickCommand
                    ' The prompt is prefilled with the current template. A Nothing result keeps
                    ' the old one; anything else, an empty string included, replaces it, and an
                    ' empty template turns the command off.
                    Dim command As String = InputBox.Show("Run this command on mouse double click in data grid. You can pass these parametars: {CellValue}, {CellText}, {RowNumber} as well as the value/text of any cell in the row by using {ColumnName}/{ColumnName_Text} or {ColumnIndex}, {ColumnIndex_Text} where ColumnName is the displayed caption of the column and ColumnIndex is the index number of the column (starting with {1}. For instance, to do a Google Search on double click on the cell text you can use this command: http://www.google.com/search?q={CellText}", "Run this command on mouse double click on grid row/cell", DoubleClickCommandString)
                    If command Is Nothing Then
                        Exit Sub
                    Else
                        DoubleClickCommandString = command
                    End If

                Case ToolbarCommands.ClearFormattingRules
                    ' Clears both the FormatConditions and the FormatRules collections.
                    Me.ActiveView.FormatConditions.Clear()
                    Me.ActiveView.FormatRules.Clear()
                ' Has no action of its own; it exists as a menu check item, and UpdateMenuStates
                ' leaves it alone too.
                Case ToolbarCommands.CurrentViewOnly
                    'nothing to execute
                Case Else
                    Throw New NotImplementedException("Grid command handler is not implemented: " & cmd.ToString())
            End Select
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Warns and stops when nothing is bound. It reuses the last pivot window unless none exists or
    ''' the modifier keys equal Control alone, so Ctrl+Shift still reuses. A user close only hides
    ''' the window, which keeps it for reuse and reloads, while closes for any other reason go
    ''' ahead. Titles count up: the first is "&lt;Caption&gt; [Pivot Table 1]".
    ''' </summary>
    Private Sub ShowPivotGrid()
        Dim ds As Object = Me.GridControl.DataSource
        If ds Is Nothing Then
            GlobalProperties.MessageBoxes.ShowWarning("There is no data loaded", "")
            Exit Sub
        End If

        If Me.m_PivotGrids Is Nothing Then
            Me.m_PivotGrids = New List(Of frmPivotGrid)()
        End If

        Dim pivot As frmPivotGrid

        If Me.m_PivotGrids.Count = 0 OrElse Control.ModifierKeys = Keys.Control Then
            pivot = New frmPivotGrid()
            pivot.MdiParent = Me.FindForm()?.MdiParent
            AddHandler pivot.FormClosing, Sub(s As Object, e As FormClosingEventArgs)
                                              If e.CloseReason = CloseReason.UserClosing Then
                                                  CType(s, Form).Visible = False
                                                  e.Cancel = True
                                              End If
                                          End Sub
            pivot.Text = String.Format("{0} [Pivot Table {1}]", Me.Caption, Me.m_PivotGrids.Count + 1)

            Me.m_PivotGrids.Add(pivot)
        Else
            pivot = Me.m_PivotGrids(Me.m_PivotGrids.Count - 1)
        End If

        pivot.LoadData(ds)
        GlobalProperties.AppForms.OpenForm(pivot, False, True)

    End Sub
    ''' <summary>
    ''' Passes the active view to the preview pane while the working indicator shows.
    ''' </summary>
    Private Sub ShowPreviewWindow()
        WorkingIndicator.Current.LongOperationOnUI(Sub()
                                                       GlobalProperties.AppForms?.SetPreviewContent(ActiveView)
                                                   End Sub, Me)
    End Sub

    ''' <summary>
    ''' Each line break gains a dashed separator line after it, and each tab becomes a line break,
    ''' so every cell sits on its own line with rows set apart. For example,
    ''' "a&lt;TAB&gt;b&lt;CRLF&gt;c" becomes "a", "b", dashes, "c" on separate lines. Nothing is
    ''' added when the text is Nothing or whitespace.
    ''' </summary>
    Public Sub AddSelectionToNotes()
        Dim selectedText As String = GetSelectedText()?.Replace(vbCrLf, vbCrLf & "-------------------------------" & vbCrLf)?.Replace(vbTab, vbCrLf)
        If String.IsNullOrWhiteSpace(selectedText) Then Exit Sub
        WorkingIndicator.Current.LongOperationOnUI(Sub()
                                                       GlobalProperties.AppForms?.AddToNotes(selectedText)
                                                   End Sub, Me)
    End Sub

    ''' <summary>
    ''' Uses the same reshaping as AddSelectionToNotes and opens the result in Notepad.
    ''' </summary>
    Public Sub ShowInNotepad()
        Dim selectedText As String = GetSelectedText()?.Replace(vbCrLf, vbCrLf & "-------------------------------" & vbCrLf)?.Replace(vbTab, vbCrLf)
        If String.IsNullOrWhiteSpace(selectedText) Then Exit Sub
        WinHelpers.ExternalWinPrograms.ShowInNotepad(selectedText)
    End Sub
    ''' <summary>
    ''' Passes the view itself, not text, so the notes window reads the selected rows' data.
    ''' </summary>
    Public Sub AddSelectedRowsToNotes()
        WorkingIndicator.Current.LongOperationOnUI(Sub()
                                                       GlobalProperties.AppForms?.AddToNotes(ActiveView)
                                                   End Sub, Me)
    End Sub

    ''' <summary>
    ''' Inside SuspendLayout and ResumeLayout it clears filters, column errors, grouping, selection,
    ''' sorting, format conditions and the filter string. It then reapplies the defaults and
    ''' rebuilds the columns from the data source, which drops calculated columns and per-column
    ''' settings. It finishes with formatting and best fit, then raises GridLayoutChanged with True
    ''' so the host can discard a stored layout.
    ''' </summary>
    Public Sub ClearLayout()
        Try
            Me.GridControl.SuspendLayout()
            Me.ActiveView.ResetAutoFilterConditions()
            Me.ActiveView.ClearColumnErrors()
            Me.ActiveView.ClearDocument()
            Me.ActiveView.ClearGrouping()
            Me.ActiveView.ClearSelection()
            Me.ActiveView.ClearSorting()
            Me.ActiveView.FormatConditions.Clear()
            Me.ActiveView.ActiveFilterString = ""

            SetGridProperties(Me.ActiveView)
            Me.ActiveView.PopulateColumns()

            AutoResizeAndFormatColumns()
            RaiseEvent GridLayoutChanged(Me, True)
        Finally
            Me.GridControl.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' The single place that defines default options for a view; RegisterView and ClearLayout apply
    ''' it. BeginUpdate, with EndUpdate in the Finally, keeps the many changes to one repaint. The
    ''' embedded navigator belongs to the GridControl, not the view, so each call resets it for all
    ''' views.
    ''' </summary>
    Private Sub SetGridProperties(gview As Grid.GridView)
        Try
            gview.BeginUpdate()
            gview.OptionsFind.AllowFindPanel = True
            gview.OptionsFind.AlwaysVisible = False
            gview.OptionsFind.ClearFindOnClose = True
            gview.OptionsFind.HighlightFindResults = True
            gview.OptionsFind.ShowCloseButton = True
            ' The find panel searches all columns 700 ms after typing stops and filters rows by
            ' default.
            gview.OptionsFind.FindDelay = 700
            gview.OptionsFind.FindFilterColumns = "*"
            gview.OptionsFind.Behavior = DevExpress.XtraEditors.FindPanelBehavior.Filter
            gview.OptionsFind.FindMode = DevExpress.XtraEditors.FindMode.Always
            gview.OptionsFind.ShowClearButton = True
            gview.OptionsFind.ShowFindButton = True
            gview.OptionsFind.SearchInPreview = False
            gview.OptionsFind.ParserKind = DevExpress.Data.Filtering.FindPanelParserKind.Mixed
            gview.OptionsFind.Condition = DevExpress.Data.Filtering.FilterCondition.Default

            gview.OptionsClipboard.ShowProgress = DevExpress.Export.ProgressMode.Never

            gview.OptionsFilter.AllowColumnMRUFilterList = True
            gview.OptionsFilter.AllowMRUFilterList = True
            gview.OptionsFilter.AllowFilterEditor = True
            gview.OptionsFilter.AllowMultiSelectInCheckedFilterPopup = True
            gview.OptionsFilter.ColumnFilterPopupMode = ColumnFilterPopupMode.Classic
            gview.OptionsFilter.DefaultFilterEditorView = DevExpress.XtraEditors.FilterEditorViewMode.VisualAndText
            gview.OptionsFilter.ShowAllTableValuesInCheckedFilterPopup = True
            gview.OptionsFilter.ShowAllTableValuesInFilterPopup = True
            gview.OptionsFilter.UseNewCustomFilterDialog = True

            gview.OptionsSelection.MultiSelect = True
            gview.OptionsSelection.UseIndicatorForSelection = True
            gview.OptionsSelection.EnableAppearanceFocusedCell = False
            gview.OptionsSelection.EnableAppearanceFocusedRow = True
            gview.OptionsSelection.MultiSelectMode = Grid.GridMultiSelectMode.CellSelect
            gview.OptionsSelection.ShowCheckBoxSelectorInPrintExport = DevExpress.Utils.DefaultBoolean.False

            gview.OptionsView.ColumnAutoWidth = False
            gview.OptionsView.RowAutoHeight = True
            gview.OptionsView.HeaderFilterButtonShowMode = DevExpress.XtraEditors.Controls.FilterButtonShowMode.Button
            gview.OptionsView.EnableAppearanceEvenRow = True
            gview.OptionsView.EnableAppearanceOddRow = True
            gview.OptionsView.ShowAutoFilterRow = True
            gview.OptionsView.ShowIndicator = True
            gview.OptionsView.ShowFooter = True
            gview.OptionsView.ShowGroupPanel = False
            gview.OptionsView.WaitAnimationOptions = DevExpress.XtraEditors.WaitAnimationOptions.Indicator
            gview.OptionsView.GroupFooterShowMode = Grid.GroupFooterShowMode.Hidden
            gview.OptionsView.NewItemRowPosition = Grid.NewItemRowPosition.None
            gview.OptionsView.BestFitMode = Grid.GridBestFitMode.Fast
            ' Best fit measures at most 1001 rows, which keeps resizing fast on large results.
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

            gview.OptionsBehavior.CacheValuesOnRowUpdating = DevExpress.Data.CacheRowValuesMode.CacheAll
            gview.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.False
            gview.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.False
            gview.OptionsBehavior.AllowFixedGroups = DevExpress.Utils.DefaultBoolean.False
            ' Starts read-only; RegisterView calls SetEditMode right after this, so m_ReadOnly
            ' decides the final state there.
            gview.OptionsBehavior.Editable = False
            gview.OptionsBehavior.ReadOnly = True

            gview.OptionsClipboard.CopyColumnHeaders = DevExpress.Utils.DefaultBoolean.False
            gview.OptionsClipboard.ClipboardMode = DevExpress.Export.ClipboardMode.PlainText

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
            gview.OptionsPrint.ShowPrintExportProgress = System.Environment.UserInteractive
            gview.OptionsPrint.UsePrintStyles = True
            gview.OptionsPrint.PrintFilterInfo = False

            gview.OptionsScrollAnnotations.ShowCustomAnnotations = DevExpress.Utils.DefaultBoolean.True
            gview.OptionsScrollAnnotations.ShowErrors = DevExpress.Utils.DefaultBoolean.True
            gview.OptionsScrollAnnotations.ShowFocusedRow = DevExpress.Utils.DefaultBoolean.True
            gview.OptionsScrollAnnotations.ShowSelectedRows = DevExpress.Utils.DefaultBoolean.True

            gview.AppearancePrint.HeaderPanel.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            gview.AppearancePrint.HeaderPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
            gview.AppearancePrint.Row.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
            gview.AppearancePrint.OddRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap

            gview.OptionsDetail.AllowZoomDetail = True
            gview.OptionsDetail.AutoZoomDetail = False
            gview.OptionsDetail.DetailMode = DevExpress.XtraGrid.Views.Grid.DetailMode.Embedded
            gview.OptionsDetail.EnableDetailToolTip = True
            gview.OptionsDetail.EnableMasterViewMode = True
            gview.OptionsDetail.ShowDetailTabs = True
            gview.OptionsDetail.ShowEmbeddedDetailIndent = DevExpress.Utils.DefaultBoolean.True
            gview.OptionsDetail.SmartDetailExpand = True
            gview.OptionsDetail.SmartDetailHeight = True

            gview.Appearance.HeaderPanel.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            gview.Appearance.HeaderPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap

            gview.OptionsPrint.AutoWidth = True
            gview.OptionsMenu.ShowConditionalFormattingItem = True
            gview.OptionsMenu.ShowGroupSummaryEditorItem = True

            gview.OptionsLayout.StoreAppearance = True
            gview.OptionsLayout.StoreFormatRules = True
            gview.OptionsLayout.StoreAllOptions = True
            gview.OptionsLayout.Columns.StoreAppearance = True
            gview.OptionsLayout.Columns.StoreAllOptions = True
            gview.OptionsLayout.Columns.AddNewColumns = True
            gview.OptionsLayout.Columns.RemoveOldColumns = False

            gview.GridControl.UseEmbeddedNavigator = True
            Dim ecn As DevExpress.XtraEditors.ControlNavigator = gview.GridControl.EmbeddedNavigator
            ecn.TextLocation = DevExpress.XtraEditors.NavigatorButtonsTextLocation.End
            ' The navigator shows the current record and the count, for example "5 of 120".
            ecn.TextStringFormat = "{0} of {1}"
            ecn.Buttons.Edit.Visible = False
            ecn.Buttons.First.Visible = True
            ecn.Buttons.Last.Visible = True
            ecn.Buttons.NextPage.Visible = True
            ecn.Buttons.PrevPage.Visible = True
            ecn.Buttons.EndEdit.Visible = False
            ecn.Buttons.Append.Visible = False
            ecn.Buttons.Remove.Visible = False
            ecn.Buttons.CancelEdit.Visible = False
        Finally
            gview.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Switches between two complete states. In edit mode, rows can be added and deleted, cells
    ''' edit in place, a new-item row sits at the bottom, and the navigator shows Cancel and Remove
    ''' instead of the page buttons. In read-only mode, all of these are reversed.
    ''' </summary>
    Private Sub SetEditMode(gview As Grid.GridView, bEdit As Boolean)
        Try
            gview.BeginUpdate()
            gview.OptionsBehavior.Editable = bEdit
            gview.OptionsBehavior.ReadOnly = Not bEdit
            If bEdit Then
                gview.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.True
                gview.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.True
                gview.OptionsBehavior.EditingMode = Grid.GridEditingMode.Inplace
                gview.OptionsView.NewItemRowPosition = Grid.NewItemRowPosition.Bottom
                gview.OptionsView.ShowButtonMode = ShowButtonModeEnum.ShowOnlyInEditor
                Dim ecn As DevExpress.XtraEditors.ControlNavigator = gview.GridControl.EmbeddedNavigator
                ecn.Buttons.CancelEdit.Visible = True
                ecn.Buttons.Remove.Visible = True
                ecn.Buttons.NextPage.Visible = False
                ecn.Buttons.PrevPage.Visible = False
            Else
                gview.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.False
                gview.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.False
                gview.OptionsBehavior.EditingMode = Grid.GridEditingMode.Default
                gview.OptionsView.NewItemRowPosition = Grid.NewItemRowPosition.None
                gview.OptionsView.ShowButtonMode = ShowButtonModeEnum.Default
                Dim ecn As DevExpress.XtraEditors.ControlNavigator = gview.GridControl.EmbeddedNavigator
                ecn.Buttons.CancelEdit.Visible = False
                ecn.Buttons.Remove.Visible = False
                ecn.Buttons.NextPage.Visible = True
                ecn.Buttons.PrevPage.Visible = True
            End If
        Finally
            gview.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a target file. A cancelled dialog returns Nothing and nothing happens. A name
    ''' ending in ".csv" (any case) uses commas, and any other name uses tabs. Both write UTF-8
    ''' values rather than display text and quote strings that contain the separator, so a value
    ''' such as "a,b" is written in quotes in a CSV file.
    ''' </summary>
    Private Sub ExportToTextFile(fname As String)
        Dim outputFile As String = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService).ShowSaveFile(fname, "Tab Separated Values files (*.tsv)|*.tsv|Comma Separated Values files (*.csv)|*.csv", Nothing, 0)
        If outputFile Is Nothing Then
            Return
        End If
        If GlobalProperties.AppForms IsNot Nothing Then GlobalProperties.AppForms.StatusBarText = "Saving file..."
        Dim bUseCommaSeparator As Boolean = False
        If outputFile.EndsWith(".csv", StringComparison.OrdinalIgnoreCase) Then
            bUseCommaSeparator = True
        End If
        Dim CommaDelimitedText As New DevExpress.XtraPrinting.TextExportOptions(",", System.Text.Encoding.UTF8, DevExpress.XtraPrinting.TextExportMode.Value)
        Dim tabDelimitedText As New DevExpress.XtraPrinting.TextExportOptions(vbTab, System.Text.Encoding.UTF8, DevExpress.XtraPrinting.TextExportMode.Value)
        CommaDelimitedText.QuoteStringsWithSeparators = True
        tabDelimitedText.QuoteStringsWithSeparators = True
        If bUseCommaSeparator Then
            Me.ActiveView.ExportToText(outputFile, CommaDelimitedText)
        Else
            Me.ActiveView.ExportToText(outputFile, tabDelimitedText)
        End If
        HelpersUI.ReportFileSaved(fname)
    End Sub

    ''' <summary>
    ''' A Nothing or bound column starts a new calculated column; an existing calculated column
    ''' opens the expression editor. The suggested name is the first unused "Calculated N" from N =
    ''' 1, so with "Calculated 1" and "Calculated 2" present it proposes "Calculated 3". The prompt
    ''' repeats until the name is unused. A cancel or empty answer returns, since VB compares
    ''' Nothing as equal to "".
    ''' </summary>
    Public Sub EditCalculatedColumn(column As GridColumn)
        If column Is Nothing OrElse column.UnboundType = DevExpress.Data.UnboundColumnType.Bound Then
            Dim newColumnName As String = ""
            Dim i As Integer = 1
            'Find new unique text for column caption
            Do
                newColumnName = "Calculated " & i
                i += 1
            Loop While ActiveView.Columns(newColumnName) IsNot Nothing

            Do
                newColumnName = InputBox.Show("Please enter the column name", "New calculated column", newColumnName)
                If newColumnName = "" Then
                    Return
                Else
                    If ActiveView.Columns(newColumnName) IsNot Nothing Then
                        GlobalProperties.MessageBoxes.ShowError("Column with name '" & newColumnName & "' already exists. Please choose a different column name", "")
                    End If
                End If
            Loop While (ActiveView.Columns(newColumnName) IsNot Nothing)

            ' The new unbound column is formatted like the data columns, and layout listeners are
            ' notified after either branch.
            column = Me.ActiveView.AddUnboundColumn(newColumnName, newColumnName)
            If column Is Nothing Then Exit Sub
            HelperFunctions.FormatColumn(column)
        Else
            Me.ActiveView.ShowUnboundExpressionEditor(column)
        End If
        RaiseEvent GridLayoutChanged(Me, False)
    End Sub
    ''' <summary>
    ''' The modal editor opens for the focused column of the focused view and is disposed by Using.
    ''' GridLayoutChanged is raised afterwards whether or not anything changed.
    ''' </summary>
    Public Sub ConditionalFormating()
        Using cFormatting As New frmConditionsEditor(CType(Me.GridControl.FocusedView, Grid.GridView).FocusedColumn, Me.ParentForm)
            cFormatting.StartPosition = FormStartPosition.CenterScreen
            Me.FindForm()?.Refresh()
            HelpersUI.ShowDialog(cFormatting)
        End Using
        RaiseEvent GridLayoutChanged(Me, False)
    End Sub
    Public Sub AutoResizeAndFormatColumns()
        AutoResizeAndFormatColumns(Me.ActiveView)
    End Sub

    Public Sub Print()
        Me.ActiveView.PrintDialog()
    End Sub

    Public Sub PrintPreview()
        Me.ActiveView.ShowRibbonPrintPreview()
    End Sub

    ''' <summary>
    ''' Column formatting goes to the given view; BestFitColumns then runs on ActiveView with True.
    ''' </summary>
    Private Sub AutoResizeAndFormatColumns(gview As Grid.GridView)
        HelperFunctions.FormatColumns(gview, False)

        Me.ActiveView.BestFitColumns(True)
    End Sub

    Public Sub RefreshDataSource()
        Me.GridControl.RefreshDataSource()
    End Sub

    ''' <summary>
    ''' Does nothing when IsTrialExpired is True. It saves the view's header and clipboard-mode
    ''' settings, applies any explicit header choice (Nothing keeps the current one), copies, and
    ''' restores both settings in the Finally, so a one-off copy never changes the CopyHeaders or
    ''' CopyFormatted toggles.
    ''' </summary>
    Public Sub CopySelectionToClipboard(Optional bIncludeHeaders As Boolean? = Nothing, Optional bIncludeFormating As Boolean? = Nothing)
        If GlobalProperties.AppContext.Extensions?.IsTrialExpired = True Then Exit Sub

        Dim oldIncludeHeaders As DevExpress.Utils.DefaultBoolean = Me.ActiveView.OptionsClipboard.CopyColumnHeaders
        Dim oldFormatting = Me.ActiveView.OptionsClipboard.ClipboardMode
        Try
            If bIncludeHeaders IsNot Nothing AndAlso bIncludeHeaders IsNot Nothing AndAlso bIncludeHeaders Then
                Me.ActiveView.OptionsClipboard.CopyColumnHeaders = DevExpress.Utils.DefaultBoolean.True
            ElseIf bIncludeHeaders IsNot Nothing AndAlso bIncludeHeaders IsNot Nothing AndAlso Not bIncludeHeaders Then
                Me.ActiveView.OptionsClipboard.CopyColumnHeaders = DevExpress.Utils.DefaultBoolean.False
            End If
            If bIncludeFormating IsNot Nothing AndAlso bIncludeFormating IsNot Nothing AndAlso bIncludeFormating Then
                Me.ActiveView.OptionsClipboard.ClipboardMode = DevExpress.Export.ClipboardMode.Formatted
            ElseIf bIncludeFormating IsNot Nothing AndAlso bIncludeFormating IsNot Nothing AndAlso Not bIncludeFormating Then
                Me.ActiveView.OptionsClipboard.ClipboardMode = DevExpress.Export.ClipboardMode.PlainText
            End If

            Me.ActiveView.OptionsClipboard.ClipboardMode = If(Me.CopyFormatted, DevExpress.Export.ClipboardMode.Formatted, DevExpress.Export.ClipboardMode.PlainText)

            Me.ActiveView.CopyToClipboard()
        Finally
            Me.ActiveView.OptionsClipboard.CopyColumnHeaders = oldIncludeHeaders
            Me.ActiveView.OptionsClipboard.ClipboardMode = oldFormatting
        End Try
    End Sub

    ''' <summary>
    ''' With a cell selection, cells follow GetSelectedCells order: a tab separates cells, a line
    ''' break starts each new row handle, and there is no trailing line break. For example, cells x,
    ''' y in row 0 and z in row 1 give "x&lt;TAB&gt;y&lt;CRLF&gt;z". Otherwise every column of each
    ''' selected row, hidden ones included, is joined with tabs, with a trailing line break per row.
    ''' With nothing selected the result is Nothing.
    ''' </summary>
    Public Function GetSelectedText(Optional bValues As Boolean = False) As String
        Dim selectedCells As DevExpress.XtraGrid.Views.Base.GridCell() = Me.ActiveView.GetSelectedCells()
        Dim res As String
        If selectedCells IsNot Nothing AndAlso selectedCells.Length <> 0 Then
            Dim selectionValue As New System.Text.StringBuilder()
            Dim currentRow As Integer = -1
            Dim firstCell As Boolean = True
            Dim bStartNewLine As Boolean = True
            For Each cell In selectedCells
                Dim value As String
                ' bValues True takes raw values. Otherwise display text is used, except that
                ' multiline button-edit columns still give raw values.
                If bValues Then
                    value = Me.ActiveView.GetRowCellValue(cell.RowHandle, cell.Column)?.ToString()
                Else
                    If TypeOf cell.Column.ColumnEdit Is RepositoryItemMultiLineButtonEdit Then
                        value = Me.ActiveView.GetRowCellValue(cell.RowHandle, cell.Column)?.ToString()
                    Else
                        value = Me.ActiveView.GetRowCellDisplayText(cell.RowHandle, cell.Column)?.ToString()
                    End If
                End If
                ' A new line starts whenever the row handle differs from the previous cell's, so a
                ' row whose cells come back apart gets a new line each time it reappears.
                If Not currentRow = cell.RowHandle Then
                    If Not firstCell Then selectionValue.AppendLine()
                    firstCell = False
                    bStartNewLine = True
                End If
                If Not bStartNewLine Then selectionValue.Append(vbTab)
                selectionValue.Append(If(value, ""))
                bStartNewLine = False
                currentRow = cell.RowHandle
            Next
            res = selectionValue.ToString()
        Else
            Dim selectedRows As Integer() = Me.ActiveView.GetSelectedRows()

            If selectedRows Is Nothing OrElse selectedRows.Length = 0 Then
                res = Nothing
            Else
                Dim selectionBuilder As New System.Text.StringBuilder()
                Dim bStartNewLine As Boolean = True
                For Each row In selectedRows
                    For Each Column In Me.ActiveView.Columns
                        Dim cellValue As String
                        If bValues Then
                            cellValue = Me.ActiveView.GetRowCellValue(row, Column)?.ToString()
                        Else
                            If TypeOf Column.ColumnEdit Is RepositoryItemMultiLineButtonEdit Then
                                cellValue = Me.ActiveView.GetRowCellValue(row, Column)?.ToString()
                            Else
                                cellValue = Me.ActiveView.GetRowCellDisplayText(row, Column)?.ToString()
                            End If
                        End If
                        If Not bStartNewLine Then selectionBuilder.Append(vbTab)
                        selectionBuilder.Append(If(cellValue, ""))
                        bStartNewLine = False
                    Next
                    selectionBuilder.AppendLine()
                    bStartNewLine = True
                Next
                res = selectionBuilder.ToString()
            End If
        End If

        Return res
    End Function

    ''' <summary>
    ''' Skipped when IsTrialExpired is True; copies raw values, such as 1500 instead of "1,500.00".
    ''' </summary>
    Public Sub CopySelectedValuesToClipboard()
        If GlobalProperties.AppContext.Extensions?.IsTrialExpired = True Then Exit Sub
        WinHelpers.ClipboardThreadSafe.SetText(GetSelectedText(True))
    End Sub

    ''' <summary>
    ''' Skipped when IsTrialExpired is True; copies the display text as the grid shows it.
    ''' </summary>
    Public Sub CopySelectedTextToClipboard()
        If GlobalProperties.AppContext.Extensions?.IsTrialExpired = True Then Exit Sub
        WinHelpers.ClipboardThreadSafe.SetText(GetSelectedText(False))
    End Sub

    ''' <summary>
    ''' The editor is read-only when the grid is, and edits are never written back. Any non-empty
    ''' result only triggers a warning that the cells stay unchanged.
    ''' </summary>
    Public Sub ShowSelectionTextInEditor()
        Dim selectedText As String = GetSelectedText(False)
        Dim newVal As String = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService).ShowMultiLineTextEditor(selectedText, Me.ReadOnly)
        If Not String.IsNullOrEmpty(newVal) Then
            GlobalProperties.MessageBoxes.ShowWarning("The cell value won't be changed although you clicked OK. The data set is not editable.", "")
        End If
    End Sub
    ''' <summary>
    ''' Three parent levels up; the result is Nothing if any level is missing or is not a
    ''' ucDatasetGridView.
    ''' </summary>
    Protected ReadOnly Property ParentDataSetGridView As ucDatasetGridView
        Get
            Return TryCast(Me.Parent?.Parent?.Parent, ucDatasetGridView)
        End Get
    End Property

    ''' <summary>
    ''' The last path passed to Save, which SaveAs proposes next time. Share and e-mail write
    ''' temporary files through Save, then put the earlier value back so temporary paths are never
    ''' offered.
    ''' </summary>
    Private m_SavedFileName As String = Nothing
    ''' <summary>
    ''' Builds one export delegate per supported format, each with a path made of the temp folder,
    ''' the caption with invalid file-name characters replaced by spaces, and the extension. For
    ''' example, on Windows "Sales: Q1" becomes "Sales  Q1.xlsx". The wizard runs the delegates,
    ''' which call Save without the saved-file report. The Finally restores the saved name and
    ''' deletes any files that were created, even when the wizard throws.
    ''' </summary>
    Private Sub OpenShareDialogBox()
        Dim fname As String = Caption.Trim.ReplaceAll(System.IO.Path.GetInvalidFileNameChars(), " ")
        Dim exportDelegates As New List(Of frmFileSharingWizard.FileExportDelegate)
        Dim savedFileName As String = m_SavedFileName
        Try
            Dim dir = System.IO.Path.GetTempPath()
            Dim fullPath = System.IO.Path.Combine(dir, fname)


            For Each ext In SupportedExportFormatsOfDataGrid
                exportDelegates.Add(New frmFileSharingWizard.FileExportDelegate() With {
                .FilePath = fullPath & "." & ext,
                .ExportDelegate = Sub(f As String)
                                      Me.Save(f, False)
                                  End Sub
            })
            Next

            CommonUiDialogs.ShowFileSharingWizard(exportDelegates, False)
        Finally
            m_SavedFileName = savedFileName
            For Each x In exportDelegates
                If System.IO.File.Exists(x.FilePath) Then
                    System.IO.File.Delete(x.FilePath)
                End If
            Next
        End Try
    End Sub
    ''' <summary>
    ''' Exports an .xlsx file into the temp folder and opens the e-mail client with it. The Finally
    ''' restores the saved name and deletes the file once ShowEmailClient returns.
    ''' </summary>
    Private Sub OpenSendMailDialogBox()
        Dim fname = Caption.Trim.ReplaceAll(System.IO.Path.GetInvalidFileNameChars(), " ") & ".xlsx"
        Dim savedFileName As String = m_SavedFileName
        Try
            Dim dir = System.IO.Path.GetTempPath()
            fname = System.IO.Path.Combine(dir, fname)
            Save(fname, False)
            CommonUiDialogs.ShowEmailClient(fname, True)
        Finally
            m_SavedFileName = savedFileName
            If System.IO.File.Exists(fname) Then
                System.IO.File.Delete(fname)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The default name comes from the argument, cleaned of invalid characters; else from the last
    ''' saved path, used as it is; else from the caption, cleaned. Filter index 0 is passed with
    ''' Excel listed first. A cancelled dialog returns Nothing and nothing is saved.
    ''' </summary>
    Public Sub SaveAs(Optional DefaultFileName As String = Nothing)
        If DefaultFileName Is Nothing Then
            If m_SavedFileName IsNot Nothing Then
                DefaultFileName = m_SavedFileName
            Else
                DefaultFileName = Caption.ReplaceAll(System.IO.Path.GetInvalidFileNameChars(), " ")
            End If
        Else
            DefaultFileName = DefaultFileName.ReplaceAll(System.IO.Path.GetInvalidFileNameChars(), " ")
        End If
        Dim saveAsFName As String = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService).ShowSaveFile(DefaultFileName, AlreLor.WinForms.Services.WinCommonDialogsService.CreateDialogFilter("Excel files (*.xlsx)|*.xlsx", "Excel 2003 files (*.xls)|*.xls", "Tab Separated File (*.tsv)|*.tsv", "Comma Separated File (*.csv)|*.csv", "Portable Document Format (*.pdf)|*.pdf", "Word file (*.docx)|*.docx", "HTML file (*.html)|*.html", "Web Archive, single file (*.mht)|*.mht", "Rich Text Format (*.rtf)|*.rtf", "Text File (*.txt)|*.txt", "All files (*.*)|*.*"), Nothing, 0)
        If saveAsFName IsNot Nothing Then
            Me.Save(saveAsFName)
        End If
    End Sub

    ''' <summary>
    ''' The exporter is picked by the lowercase extension; any other extension, such as .txt, .tsv
    ''' or .htm, goes to the text exporter. PDF ignores the options from PrintingHelpers. Export
    ''' exceptions propagate to the caller, and only a successful export records the path and,
    ''' unless disabled, reports the save.
    ''' </summary>
    Public Sub Save(fname As String, Optional bReportFileSaved As Boolean = True)
        If GlobalProperties.AppForms IsNot Nothing Then
            GlobalProperties.AppForms.StatusBarText = "Saving results file " & fname
        End If

        Dim options = PrintingHelpers.GetPrintingOptions(fname)
        With Me.GridControl
            If fname.ToLower.EndsWith(".xlsx") Then
                .ExportToXlsx(fname, options)
            ElseIf fname.ToLower.EndsWith(".xls") Then
                .ExportToXls(fname, options)
            ElseIf fname.ToLower.EndsWith(".rtf") Then
                .ExportToRtf(fname, options)
            ElseIf fname.ToLower.EndsWith(".pdf") Then
                .ExportToPdf(fname)
            ElseIf fname.ToLower.EndsWith(".csv") Then
                .ExportToCsv(fname, options)
            ElseIf fname.ToLower.EndsWith(".docx") Then
                .ExportToDocx(fname, options)
            ElseIf fname.ToLower.EndsWith(".html") Then
                .ExportToHtml(fname, options)
            ElseIf fname.ToLower.EndsWith(".mht") Then
                .ExportToMht(fname, options)
            Else
                .ExportToText(fname, options)
            End If
        End With

        m_SavedFileName = fname
        If bReportFileSaved Then HelpersUI.ReportFileSaved(fname)
    End Sub
    ''' <summary>
    ''' Order matters: defaults first, then edit mode, which must follow because the defaults set
    ''' read-only, then handlers, then column formatting and best fit.
    ''' </summary>
    Protected Sub RegisterView(gv As Grid.GridView)
        SetGridProperties(gv)
        SetEditMode(gv, Not Me.m_ReadOnly)
        RegisterViewEventHandlers(gv)
        AutoResizeAndFormatColumns(gv)
    End Sub

    ''' <summary>
    ''' Replaces each column's caption with its field name, which undoes friendly captions.
    ''' </summary>
    Public Sub SetColumnFieldsCaptions(view As Grid.GridView)
        For ind = 0 To view.Columns.Count - 1
            view.Columns(ind).Caption = view.Columns(ind).FieldName
        Next
    End Sub

    ''' <summary>
    ''' Only the three fixed-style commands compute a checked state, from the column's current Fixed
    ''' value; any other command starts unchecked.
    ''' </summary>
    Private Function CreateMenuCheckItem(caption As String, column As GridColumn, cmd As MenuInfo.MenuCommands, image As Image) As DXMenuCheckItem
        Dim bCheckItem As Boolean = False
        Select Case cmd
            Case MenuInfo.MenuCommands.ColumnFixedNone
                bCheckItem = column.Fixed = DevExpress.XtraGrid.Columns.FixedStyle.None
            Case MenuInfo.MenuCommands.ColumnFixedLeft
                bCheckItem = column.Fixed = DevExpress.XtraGrid.Columns.FixedStyle.Left
            Case MenuInfo.MenuCommands.ColumnFixedRight
                bCheckItem = column.Fixed = DevExpress.XtraGrid.Columns.FixedStyle.Right
        End Select
        Dim tgi As New DXMenuCheckItem(caption, bCheckItem, image, AddressOf OnMenuClick)
        tgi.Tag = New MenuInfo(column, cmd)
        Return tgi
    End Function

    Private Function CreateMenuItem(caption As String, column As GridColumn, cmd As MenuInfo.MenuCommands, image As Image) As DXMenuItem
        Dim tgi As New DXMenuItem(caption, AddressOf OnMenuClick, image)
        tgi.Tag = New MenuInfo(column, cmd)
        Return tgi
    End Function

    ''' <summary>
    ''' Items without a MenuInfo tag are ignored. FormatCells writes the chosen format string only
    ''' when the dialog returns a result. CalculatedField edits an unbound column and creates a new
    ''' one for a bound column.
    ''' </summary>
    Private Sub OnMenuClick(sender As Object, e As EventArgs)
        Try
            Dim info As DataGridControl.MenuInfo = TryCast((TryCast(sender, DXMenuItem)).Tag, MenuInfo)
            If info Is Nothing Then Exit Sub
            Select Case info.cmd
                Case MenuInfo.MenuCommands.ColumnFixedNone
                    info.Column.Fixed = DevExpress.XtraGrid.Columns.FixedStyle.None
                Case MenuInfo.MenuCommands.ColumnFixedLeft
                    info.Column.Fixed = DevExpress.XtraGrid.Columns.FixedStyle.Left
                Case MenuInfo.MenuCommands.ColumnFixedRight
                    info.Column.Fixed = DevExpress.XtraGrid.Columns.FixedStyle.Right
                Case MenuInfo.MenuCommands.SelectColumn
                    ' Selects the cells of the clicked column from row 0 to the last row of that
                    ' column's view.
                    Me.ActiveView.SelectCells(0, info.Column, CType(info.Column.View, BaseView).RowCount - 1, info.Column)
                Case MenuInfo.MenuCommands.GridShowFooter
                    Me.ActiveView.OptionsView.ShowFooter = Not Me.ActiveView.OptionsView.ShowFooter
                Case MenuInfo.MenuCommands.GridShowGroupFooter
                    Me.ActiveView.OptionsView.GroupFooterShowMode = If(Me.ActiveView.OptionsView.GroupFooterShowMode <> DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.VisibleAlways, DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.VisibleAlways, DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.Hidden)
                Case MenuInfo.MenuCommands.MergeCells
                    Me.ActiveView.OptionsView.AllowCellMerge = Not Me.ActiveView.OptionsView.AllowCellMerge
                Case MenuInfo.MenuCommands.ColumnProperties
                    If GlobalProperties.AppForms IsNot Nothing Then
                        GlobalProperties.AppForms.PropertiesObject = info.Column
                    End If
                Case MenuInfo.MenuCommands.GridProperties
                    If GlobalProperties.AppForms IsNot Nothing Then
                        GlobalProperties.AppForms.PropertiesObject = Me.ActiveView
                    End If
                Case MenuInfo.MenuCommands.FormatCells
                    Dim FormatString As String = info.Column.DisplayFormat.FormatString
                    Dim xx = CommonDevExpressUiDialogs.GetFormatString(FormatString, Me)
                    If xx IsNot Nothing Then
                        Dim xxx As String = xx.Item2
                        FormatString = xx.Item1
                        info.Column.DisplayFormat.FormatString = FormatString
                    End If

                Case MenuInfo.MenuCommands.SaveAs
                    SaveAs()

                Case MenuInfo.MenuCommands.CalculatedField
                    If info.Column.UnboundType <> DevExpress.Data.UnboundColumnType.Bound Then
                        EditCalculatedColumn(info.Column)
                    Else
                        EditCalculatedColumn(Nothing)
                    End If
            End Select
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cell menu commands, imported by ContextMenuHelpers from their attributes.
    ''' ExecuteCellContextMenuCommand accepts item tags that start with this enum's full name and
    ''' parses the part after the last dot back into a member, so member names must stay in step
    ''' with that parsing.
    ''' </summary>
    Private Enum CellContextMenuCommands
        <MenuItem(ImageKey:="Edit", ToolTip:="Open text editor with selected text for easier preview and instant change if needed but the values wont be saved in the result set")>
        ShowSelectedText

        <MenuItem(ImageKey:="Copy", ToolTip:="Copy the selected cells with text formatting (ex. 1,500.00).", BeginGroup:=True)>
        CopySelectedText

        <MenuItem(ImageKey:="Copy", ToolTip:="Copy the selected cells without text formatting (ex. 1500).")>
        CopySelectedValues

        <MenuItem(ImageKey:="Preview", BeginGroup:=True, Caption:="Preview selected rows")>
        PreviewSelection

        <MenuItem(ImageKey:="SelectTableColumn")>
        SelectEntireColumn

        <MenuPage("Focused Cell")>
        <MenuItem(ImageKey:="Copy", ToolTip:="Copy the text of focused cell regarding the rest of the selection.")>
        CopyFocusedCell

        <MenuItem(ImageKey:="SelectTableRow", BeginGroup:=True)>
        SelectRowsWithThisCellValue

        <MenuItem(ImageKey:="Filter", BeginGroup:=True)>
        FilterRowsByThisCellValue

        <MenuItem(ImageKey:="ClearFilter")>
        ClearFilterForThisColumn

        <MenuItem(ImageKey:="Bookmark", BeginGroup:=True)>
        ToggleBookmarksForThisCellValue

        <MenuItem(ImageKey:="error", BeginGroup:=True)>
        MarkErrorsForThisCellValue

        <MenuItem(ImageKey:="warning")>
        MarkWarningForThisCellValue

        <MenuItem(ImageKey:="question")>
        MarkQuestionForThisCellValue

        <MenuItem(ImageKey:="success")>
        MarkSuccessForThisCellValue

        <MenuItem(ImageKey:="ClearBookmarks", BeginGroup:=True)>
        ClearBookmarksForThisCellValue
    End Enum

    ''' <summary>
    ''' Returns False when the item is not one of these commands, so the caller tries
    ''' ToolbarCommands. It returns True otherwise, even when the command fails, since the failure
    ''' is reported here. The value-based commands first find every row whose value in the clicked
    ''' column equals the clicked value, so marking "Paris" in a City column marks all Paris rows.
    ''' </summary>
    Private Function ExecuteCellContextMenuCommand(Column As GridColumn, cellValue As Object, cellText As String, sender As Object, i As DevExpress.Utils.Menu.DXMenuItemEventArgs) As Boolean
        Try
            If i.Item.Tag Is Nothing Then Return False
            If Not i.Item.Tag.ToString.StartsWith(GetType(CellContextMenuCommands).FullName) Then Return False

            Dim stag = i.Item.Tag.ToString()
            stag = stag.Substring(stag.LastIndexOf(".") + 1)
            Dim tag As CellContextMenuCommands = CType(System.Enum.Parse(GetType(CellContextMenuCommands), stag), CellContextMenuCommands)
            Select Case tag
                Case CellContextMenuCommands.ShowSelectedText
                    ShowSelectionTextInEditor()
                Case CellContextMenuCommands.CopySelectedText
                    Me.CopySelectedTextToClipboard()
                Case CellContextMenuCommands.CopyFocusedCell
                    ' Copies only the clicked cell's display text. When IsTrialExpired is True it
                    ' returns True without copying, so the caller does not try the toolbar
                    ' commands.
                    If GlobalProperties.AppContext.Extensions?.IsTrialExpired Then
                        Return True
                    End If
                    WinHelpers.ClipboardThreadSafe.SetText(cellText)
                Case CellContextMenuCommands.CopySelectedValues
                    Me.CopySelectedValuesToClipboard()
                Case CellContextMenuCommands.PreviewSelection
                    ExecuteCommand(ToolbarCommands.PreviewSelection)
                Case CellContextMenuCommands.SelectEntireColumn
                    Me.ActiveView.SelectCells(0, Column, CType(Column.View, BaseView).RowCount - 1, Column)

                Case CellContextMenuCommands.SelectRowsWithThisCellValue
                    Try
                        ' SelectRow adds to the current selection, so earlier selections stay.
                        ' EndSelection sits in the Finally so the view never stays in a batched
                        ' selection.
                        Me.ActiveView.BeginSelection()
                        Dim rows As List(Of Integer) = HelperFunctions.GetRowHandlesByColumnValue(Me.ActiveView, Column, cellValue)
                        For Each r In rows
                            Me.ActiveView.SelectRow(r)
                        Next
                    Finally
                        Me.ActiveView.EndSelection()
                    End Try
                Case CellContextMenuCommands.FilterRowsByThisCellValue
                    ' Sets the auto-filter row to equal the clicked value;
                    ' ClearFilterForThisColumn below resets that column's auto filter to Nothing
                    ' with the Default condition.
                    Me.ActiveView.SetAutoFilterValue(Column, cellValue, DevExpress.XtraGrid.Columns.AutoFilterCondition.Equals)
                Case CellContextMenuCommands.ClearFilterForThisColumn
                    Me.ActiveView.SetAutoFilterValue(Column, Nothing, DevExpress.XtraGrid.Columns.AutoFilterCondition.Default)
                Case CellContextMenuCommands.ToggleBookmarksForThisCellValue
                    Dim rows As List(Of Integer) = HelperFunctions.GetRowHandlesByColumnValue(Me.ActiveView, Column, cellValue)
                    ToggleBookmarks(rows.ToArray, Drawing.Color.Transparent)
                Case CellContextMenuCommands.MarkErrorsForThisCellValue
                    Dim rows As List(Of Integer) = HelperFunctions.GetRowHandlesByColumnValue(Me.ActiveView, Column, cellValue)
                    ToggleBookmarks(rows.ToArray, SkinHelpers.Instance.ErrorColor)
                Case CellContextMenuCommands.MarkWarningForThisCellValue
                    Dim rows As List(Of Integer) = HelperFunctions.GetRowHandlesByColumnValue(Me.ActiveView, Column, cellValue)
                    ToggleBookmarks(rows.ToArray, SkinHelpers.Instance.WarningColor)
                Case CellContextMenuCommands.MarkQuestionForThisCellValue
                    Dim rows As List(Of Integer) = HelperFunctions.GetRowHandlesByColumnValue(Me.ActiveView, Column, cellValue)
                    ToggleBookmarks(rows.ToArray, SkinHelpers.Instance.QuestionColor)
                Case CellContextMenuCommands.MarkSuccessForThisCellValue
                    Dim rows As List(Of Integer) = HelperFunctions.GetRowHandlesByColumnValue(Me.ActiveView, Column, cellValue)
                    ToggleBookmarks(rows.ToArray, SkinHelpers.Instance.SuccessColor)
                Case CellContextMenuCommands.ClearBookmarksForThisCellValue
                    Dim rows As List(Of Integer) = HelperFunctions.GetRowHandlesByColumnValue(Me.ActiveView, Column, cellValue)
                    ClearBookmarks(rows.ToArray)
                Case Else
                    Throw New NotImplementedException
            End Select
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The string must name a ToolbarCommands member exactly, because Enum.Parse here is
    ''' case-sensitive. Empty strings are ignored, and an unknown name throws into the handler
    ''' below. ExecuteCommand handles its own failures, so UpdateToolbarCommands is still raised
    ''' after a command that fails.
    ''' </summary>
    Public Sub ExecuteToolbarCommand(cmd As String, Optional e As DXMenuItemEventArgs = Nothing)
        Try
            If String.IsNullOrEmpty(cmd) Then Exit Sub
            Dim t As ToolbarCommands = CType(System.Enum.Parse(GetType(ToolbarCommands), cmd), ToolbarCommands)
            ExecuteCommand(t)
            m_PreviosView = Me.ActiveView
            RaiseEvent UpdateToolbarCommands(Me.ActiveView)
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The view that the last string-dispatched toolbar command ran against.
    ''' </summary>
    Private m_PreviosView As BaseView = Nothing
    ''' <summary>
    ''' Builds a menu over ActiveView with every ToolbarCommands item and syncs check states. The
    ''' first item's BeginGroup is cleared so the menu does not open with a separator. A click uses
    ''' the item's tag, or its caption when the tag is empty, and runs the parsed member only if
    ''' that text starts with the enum's full name. rowHandle is only passed on through the event.
    ''' </summary>
    Protected Function CreateRowIndicatorContextMenu(rowHandle As Integer) As DXPopupMenu
        Dim menu As DXPopupMenu = New DevExpress.XtraGrid.Menu.GridViewMenu(Me.ActiveView)
        ContextMenuHelpers.ImportMenuItemsFromEnum(menu, GetType(ToolbarCommands), True)
        UpdateMenuStates(menu)
        menu.Items(0).BeginGroup = False

        AddHandler menu.ItemClick, Sub(sender, e)
                                       Dim cmdtag As String = If(String.IsNullOrEmpty(e.Item?.Tag?.ToString), e.Item.Caption, e.Item?.Tag?.ToString)
                                       If cmdtag.StartsWith(GetType(ToolbarCommands).FullName) Then
                                           cmdtag = cmdtag.Substring(cmdtag.LastIndexOf(".") + 1)
                                           ExecuteCommand(CType(System.Enum.Parse(GetType(ToolbarCommands), cmdtag), ToolbarCommands))
                                       End If
                                   End Sub

        RaiseEvent CreateRowIndicatorContextMenuEvent(Me, menu, rowHandle)

        Return menu
    End Function

    ''' <summary>
    ''' For each ToolbarCommands member whose MenuItem attribute is a check item, the matching item
    ''' is found by caption (the attribute's Caption if set, else the enum description) and its
    ''' Checked value is set from ActiveView. Missing items are skipped. A new check-item member
    ''' needs a case here; otherwise a log entry is written, but only with a debugger attached.
    ''' Exceptions are swallowed unless a debugger is attached.
    ''' </summary>
    Protected Sub UpdateMenuStates(menu As DXPopupMenu)
        Try
            If Me.ActiveView Is Nothing Then Exit Sub

            Dim t As Type = GetType(ToolbarCommands)
            For Each cmd In System.Enum.GetValues(t)
                Dim mAttr As MenuItemAttribute = CType(Attribute.GetCustomAttribute(t.GetField([Enum].GetName(t, cmd)), GetType(MenuItemAttribute), True), MenuItemAttribute)
                If mAttr IsNot Nothing AndAlso mAttr.IsCheckItem Then
                    Dim cmdName As String = EnumDescriptionAttribute.GetEnumDescription(cmd)
                    If Not String.IsNullOrWhiteSpace(mAttr.Caption) Then cmdName = mAttr.Caption

                    Dim mmi As DXMenuCheckItem = TryCast(ContextMenuHelpers.FindMenuItemRecursive(menu, cmdName), DXMenuCheckItem)
                    If mmi Is Nothing Then Continue For

                    Select Case CType(cmd, ToolbarCommands)
                        Case ToolbarCommands.CurrentViewOnly, ToolbarCommands.SaveSelectionOnly
                            'nothings to set
                        Case ToolbarCommands.GroupPanel
                            mmi.Checked = Me.ActiveView.OptionsView.ShowGroupPanel
                        Case ToolbarCommands.AutoFilterRow
                            mmi.Checked = Me.ActiveView.OptionsView.ShowAutoFilterRow
                        Case ToolbarCommands.SingleRowSelection
                            mmi.Checked = Not Me.ActiveView.OptionsSelection.MultiSelect

                        Case ToolbarCommands.CopyHeaders
                            mmi.Checked = Me.ActiveView.OptionsClipboard.CopyColumnHeaders <> DevExpress.Utils.DefaultBoolean.False
                        Case ToolbarCommands.CopyFormatted
                            mmi.Checked = Me.ActiveView.OptionsClipboard.ClipboardMode = DevExpress.Export.ClipboardMode.Formatted
                        Case ToolbarCommands.ColumnHeaders
                            mmi.Checked = Me.ActiveView.OptionsView.ShowColumnHeaders
                        Case ToolbarCommands.Footer
                            mmi.Checked = Me.ActiveView.OptionsView.ShowFooter
                        Case ToolbarCommands.GroupFooter
                            mmi.Checked = Me.ActiveView.OptionsView.GroupFooterShowMode <> DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.Hidden
                        Case ToolbarCommands.TruncateLargeText
                            Dim te As RepositoryItemMultiLineButtonEdit = CType(Me.ActiveView.GridControl.RepositoryItems.Item("textMultilineEdit"), RepositoryItemMultiLineButtonEdit)
                            If te Is Nothing Then Continue For
                            mmi.Checked = te.TruncateText
                        Case ToolbarCommands.HighlightCellText
                            Dim te As RepositoryItemMultiLineButtonEdit = CType(Me.ActiveView.GridControl.RepositoryItems.Item("textMultilineEdit"), RepositoryItemMultiLineButtonEdit)
                            If te Is Nothing Then Continue For
                            mmi.Checked = te.HighlightCellText
                        Case ToolbarCommands.RowIndicator
                            mmi.Checked = Me.ActiveView.OptionsView.ShowIndicator
                        Case ToolbarCommands.GroupedColumns
                            mmi.Checked = Me.ActiveView.OptionsView.ShowGroupedColumns
                        Case ToolbarCommands.OddEvenRow
                            mmi.Checked = Me.ActiveView.OptionsView.EnableAppearanceOddRow
                        Case ToolbarCommands.HorizontalLines
                            mmi.Checked = Not (Me.ActiveView.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.False)
                        Case ToolbarCommands.VerticalLines
                            mmi.Checked = Not (Me.ActiveView.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.False)
                        Case ToolbarCommands.EditMode
                            mmi.Checked = Not Me.ReadOnly
                        Case ToolbarCommands.CellMerge
                            mmi.Checked = Me.ActiveView.OptionsView.AllowCellMerge
                        Case ToolbarCommands.FindBehiveInSearchMode
                            mmi.Checked = (Me.ActiveView.OptionsFind.Behavior = DevExpress.XtraEditors.FindPanelBehavior.Search)
                        Case ToolbarCommands.ColumnAutoWidth
                            mmi.Checked = Me.ActiveView.OptionsView.ColumnAutoWidth
                        Case ToolbarCommands.RowAutoHeight
                            mmi.Checked = Me.ActiveView.OptionsView.RowAutoHeight
                        Case ToolbarCommands.CheckBoxSelection
                            mmi.Checked = (Me.ActiveView.OptionsSelection.MultiSelectMode = DevExpress.XtraGrid.Views.Grid.GridMultiSelectMode.CheckBoxRowSelect)
                        Case ToolbarCommands.CellSelection
                            mmi.Checked = (Me.ActiveView.OptionsSelection.MultiSelectMode = DevExpress.XtraGrid.Views.Grid.GridMultiSelectMode.CellSelect)
                        Case ToolbarCommands.ScrollBarAnnotations
                            mmi.Checked = Me.ActiveView.OptionsScrollAnnotations.ShowCustomAnnotations = DevExpress.Utils.DefaultBoolean.True
                        Case Else
                            If Diagnostics.Debugger.IsAttached Then
                                GlobalProperties.Logger.[Error]("There is toolbar check item that is not updated: " & mmi.Caption, Nothing)
                            End If
                    End Select
                End If
            Next
        Catch ex As Exception
            If Diagnostics.Debugger.IsAttached Then
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' True only when the row's data-source index is in the Transparent set, the plain bookmark;
    ''' colored marks do not count. Indicator painting and ToggleBookmark rely on this.
    ''' </summary>
    Public Function IsRowBookamrked(view As Grid.GridView, rowHandle As Integer) As Boolean
        If m_BookmarkRowColors?.Count = 0 Then Return False
        If view Is Nothing Then Return False

        If m_BookmarkRowColors.ContainsKey(view) Then
            Dim rowColors As Dictionary(Of System.Drawing.Color, HashSet(Of Integer)) = m_BookmarkRowColors(view)
            If rowColors.Count = 0 Then Return False
            For Each kvp In rowColors
                If kvp.Key = System.Drawing.Color.Transparent AndAlso kvp.Value.Contains(view.GetDataSourceRowIndex(rowHandle)) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Clears every color for the active view only; other views keep their marks.
    ''' </summary>
    Public Sub ClearBookmarks()
        BookmarkRowColors?.Clear()
        RefreshView()
    End Sub

    ''' <summary>
    ''' Tries three outcomes in order. A hyperlink cell with an http, https or mailto value opens
    ''' through the shell "open" verb after a one-time confirmation. Otherwise, with a command
    ''' template, the expanded command runs after a one-time confirmation. If neither applies, or
    ''' the user declines either question, the preview is set on a thread-pool thread through
    ''' Task.Run.
    ''' </summary>
    Private Async Sub DoRowDoubleClick(view As Grid.GridView, pt As Point)
        Try
            Dim hitInfo As GridHitInfo = view.CalcHitInfo(pt)
            Dim linkUri As Uri = Nothing
            If hitInfo.InRowCell AndAlso TypeOf hitInfo.Column.ColumnEdit Is RepositoryItemHyperLinkEdit AndAlso TryGetWebLink(view.GetRowCellValue(hitInfo.RowHandle, hitInfo.Column), linkUri) Then
                If m_dontAskForHyperlinkOpen OrElse GlobalProperties.MessageBoxes.ShowConfirm("Would you like to open this URL (this message will not be shown anymore after your confirmation)?", "") Then
                    m_dontAskForHyperlinkOpen = True
                    Dim proc As New Process()
                    proc.StartInfo.FileName = linkUri.AbsoluteUri
                    proc.StartInfo.Verb = "open"
                    proc.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                    proc.Start()
                    Return
                End If
            End If

            If Not String.IsNullOrWhiteSpace(DoubleClickCommandString) Then
                If hitInfo.InRow OrElse hitInfo.InRowCell Then
                    Dim command As String = DoubleClickCommandString
                    Dim cellValue As String = ""
                    Dim cellText As String = ""
                    If hitInfo.Column IsNot Nothing Then
                        cellValue = hitInfo.View.GetRowCellValue(hitInfo.RowHandle, hitInfo.Column)?.ToString()
                        cellText = hitInfo.View.GetRowCellDisplayText(hitInfo.RowHandle, hitInfo.Column)
                    End If
                    ' {RowNumber} receives the zero-based row handle, not the 1-based number in
                    ' the indicator. Then, for each column in collection order (hidden ones
                    ' included, counted from 1), {FieldName} and {index} get the value, and
                    ' {index_Text} and {FieldName_Text} get the display text. For example, "open
                    ' {2}" with "x" in the second column becomes "open x".
                    command = StringHelpers.ReplaceString(command, "{CellValue}", cellValue, False)
                    command = StringHelpers.ReplaceString(command, "{CellText}", cellText, False)
                    command = StringHelpers.ReplaceString(command, "{RowNumber}", hitInfo.RowHandle.ToString(), False)
                    Dim columnIndex As Integer = 1
                    For Each col As GridColumn In hitInfo.View.Columns
                        Dim colValue As String = hitInfo.View.GetRowCellValue(hitInfo.RowHandle, col)?.ToString()
                        Dim colText As String = hitInfo.View.GetRowCellDisplayText(hitInfo.RowHandle, col)
                        command = StringHelpers.ReplaceString(command, "{" & col.FieldName & "}", colValue, False)
                        command = StringHelpers.ReplaceString(command, "{" & columnIndex & "}", colValue, False)
                        command = StringHelpers.ReplaceString(command, "{" & columnIndex & "_Text}", colText, False)
                        command = StringHelpers.ReplaceString(command, "{" & col.FieldName & "_Text}", colText, False)
                        columnIndex += 1
                    Next
                    ' The question shows the fully expanded command and repeats on each
                    ' double-click until the user accepts once.
                    If Not m_bRunDoubleClickCommand AndAlso GlobalProperties.MessageBoxes.ShowConfirm("The following command will run on mouse double-click event. Do you agree (this message will not be displayed next time)?" & vbCrLf & vbCrLf & command, "") Then
                        m_bRunDoubleClickCommand = True
                    End If
                    If m_bRunDoubleClickCommand Then
                        Process.Start(command)
                        Return
                    End If
                End If
            End If

            Await Task.Run(Sub()
                               GlobalProperties.AppForms?.SetPreviewContent(view)
                           End Sub)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Trims the value's text and accepts only an absolute URI whose scheme is http, https or
    ''' mailto. Anything else, for example a path such as C:\temp\a.txt, which parses as a file URI,
    ''' is rejected, so the double-click moves on to the other actions.
    ''' </summary>
    Private Shared Function TryGetWebLink(linkValue As Object, ByRef linkUri As Uri) As Boolean
        linkUri = Nothing
        If linkValue Is Nothing Then Return False
        Dim parsed As Uri = Nothing
        If Not Uri.TryCreate(linkValue.ToString().Trim(), UriKind.Absolute, parsed) Then Return False
        If parsed.Scheme = Uri.UriSchemeHttp OrElse parsed.Scheme = Uri.UriSchemeHttps OrElse parsed.Scheme = Uri.UriSchemeMailto Then
            linkUri = parsed
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Right button only. The row indicator or a column filter button gets the toolbar menu, a data
    ''' cell gets the cell menu with its value and text, and any other spot gets nothing.
    ''' CreateCellContextMenu contains no Await, so it runs to completion before this handler
    ''' continues.
    ''' </summary>
    Private Async Sub View_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Return
        Dim view As Grid.GridView = CType(sender, Grid.GridView)
        Dim hitInfo As GridHitInfo = view.CalcHitInfo(e.Location)
        If hitInfo Is Nothing Then Return

        If hitInfo.HitTest = GridHitTest.RowIndicator OrElse e.Button = MouseButtons.Right AndAlso hitInfo.HitTest = GridHitTest.ColumnFilterButton Then
            Dim indicatorMenuManager As New SkinMenuManager(DevExpress.LookAndFeel.UserLookAndFeel.Default)
            indicatorMenuManager.ShowPopupMenu(CreateRowIndicatorContextMenu(hitInfo.RowHandle), view.GridControl, e.Location)
            Return
        End If
        If hitInfo.HitTest <> GridHitTest.RowCell Then Return

        Dim cellValue As Object = hitInfo.View.GetRowCellValue(hitInfo.RowHandle, hitInfo.Column)
        Dim cellText As String = hitInfo.View.GetRowCellDisplayText(hitInfo.RowHandle, hitInfo.Column)
        Dim cellMenuManager As New SkinMenuManager(DevExpress.LookAndFeel.UserLookAndFeel.Default)
        cellMenuManager.ShowPopupMenu(Await CreateCellContextMenu(hitInfo.Column, cellValue, cellText), view.GridControl, e.Location)
    End Sub

    ''' <summary>
    ''' Cell commands come first, then the toolbar items. The click handler tries the cell commands
    ''' and falls back to toolbar parsing. It captures the clicked column, value and text at the
    ''' time the menu is built. If importing the cell commands fails, the failure is reported only
    ''' under a debugger and the menu is still built from the toolbar items.
    ''' </summary>
    Private Async Function CreateCellContextMenu(Column As GridColumn, cellValue As Object, cellText As String) As Task(Of DXPopupMenu)
        Dim menu As New DXPopupMenu(Me)
        AddHandler menu.ItemClick, Sub(sender, e)
                                       If Not ExecuteCellContextMenuCommand(Column, cellValue, cellText, sender, e) Then
                                           Dim cmdtag As String = If(String.IsNullOrEmpty(e.Item.Tag?.ToString()), e.Item.Caption, e.Item.Tag.ToString())
                                           If cmdtag.StartsWith(GetType(ToolbarCommands).FullName) Then
                                               cmdtag = cmdtag.Substring(cmdtag.LastIndexOf(".") + 1)
                                               ExecuteCommand(CType(System.Enum.Parse(GetType(ToolbarCommands), cmdtag), ToolbarCommands))
                                           End If
                                       End If
                                   End Sub
        Try
            ContextMenuHelpers.ImportMenuItemsFromEnum(menu, GetType(CellContextMenuCommands), True)
        Catch ex As Exception
            If Diagnostics.Debugger.IsAttached Then
                GlobalProperties.ExceptionHandler.HandleDebugException(ex)
            End If
        End Try
        ContextMenuHelpers.ImportMenuItemsFromEnum(menu, GetType(ToolbarCommands), True)
        UpdateMenuStates(menu)
        menu.Items(0).BeginGroup = False

        ' The submenu is built from the selected text, or from the clicked value when nothing is
        ' selected, and is added only if the helper produced items.
        Dim moreMenu As New DXPopupMenu(Me)
        moreMenu.BeginGroup = True
        moreMenu.Caption = "More for selected text"
        Try
            Dim selectedText As String = GetSelectedText(False)
            If String.IsNullOrWhiteSpace(selectedText) Then
                selectedText = cellValue?.ToString()
            End If
            ContextMenuHelpers.ImportMenuItemsForSomeTextString(moreMenu, selectedText)
        Catch ex As Exception
            If Diagnostics.Debugger.IsAttached Then
                GlobalProperties.ExceptionHandler.HandleDebugException(ex)
            End If
        End Try
        If moreMenu.Items.Count > 0 Then
            menu.Items.Add(moreMenu)
        End If

        UpdateMenuStates(menu)
        Return menu
    End Function

    ''' <summary>
    ''' Pairs a column with a header-menu command and is stored in the menu item's Tag for
    ''' OnMenuClick.
    ''' </summary>
    Private Class MenuInfo
        Public Sub New(column As GridColumn, style As MenuInfo.MenuCommands)
            Me.Column = column
            Me.cmd = style
        End Sub

        Public cmd As MenuInfo.MenuCommands
        Public Column As GridColumn

        Public Enum MenuCommands
            ''' <summary>
            ''' Numbering starts at 1, so the default value 0 matches no command.
            ''' </summary>
            ColumnFixedNone = 1
            ColumnFixedLeft
            ColumnFixedRight
            GridShowFooter
            GridShowGroupFooter
            SelectColumn
            MergeCells
            ColumnProperties
            GridProperties
            FormatCells
            CalculatedField
            SaveAs
        End Enum
    End Class

    ''' <summary>
    ''' Drives the toolbar and menus through its MenuPage, MenuGroup and MenuItem attributes. Member
    ''' names are the strings that ExecuteToolbarCommand and the menu tags parse, so renaming a
    ''' member breaks callers that pass the old name. Every member has a case in ExecuteCommand, and
    ''' check items also need one in UpdateMenuStates.
    ''' </summary>
    Public Enum ToolbarCommands
        <MenuPage(Caption:="Grid")>
        <MenuGroup(Caption:="Actions")>
        <MenuItem(ImageKey:="Preview")>
        ShowPreview = 1

        <MenuItem(ImageKey:="Pivot", Caption:="Pivot grid", ToolTip:="Open pivot grid and chart to analyze the data of the currently selected data grid view. Hold CTRL to always open new pivot grid window.")>
        PivotGrid

        <MenuItem(ImageKey:="FormatAsTable", BeginGroup:=True)>
        ConditionalFormatting

        <MenuItem(ImageKey:="AddCalculatedField", Caption:="Calculated field...", ToolTip:="Add or edit calculated field using a expression editor. If focuesd column is a calculated field it will be edited, otherwise new calculated field will be aded.")>
        AddCalculatedField

        <MenuItem(ImageKey:="FormatCells", Shortcut:=Shortcut.CtrlD)>
        EditForm

        <MenuGroup(Caption:="Columns And Grouping")>
        <MenuItem(ImageKey:="AddColumn")>
        ColumnChooser

        <MenuItem(BeginGroup:=True)>
        HideEmptyColumns

        ShowAllColumns

        <MenuItem(ImageKey:="ExpandFieldPivotTable", BeginGroup:=True)>
        ExpandAllGroups

        <MenuItem(ImageKey:="CollapseFieldPivotTable")>
        CollapseAllGroups

        <MenuGroup(Caption:="All properties")>
        <MenuItem(ImageKey:="Properties", Caption:="Advanced Grid Properties", BeginGroup:=True)>
        Properties

        <MenuPage(Caption:="Filter")>
        <MenuGroup(Caption:="Find")>
        <MenuItem(ImageKey:="find", Shortcut:=Shortcut.CtrlF, ToolTip:="Highlight search results in cells across all columns. Find panel uses the OR operator to build a search query trough all fields. The operator changes to AND only when a user explicitly adds the + sign. Example: ""administrator Bob +IT"" filter string is treated as the ""(administrator AND Bob) OR (Bob AND IT)"". To search for a string that contains a space character, you need to enclose this string in quotation marks. You can type - to exclude records that contain a specific word.")>
        ShowFindPanel

        ''' <summary>
        ''' Checked means the find panel is in Search mode, which keeps non-matching rows visible.
        ''' </summary>
        <MenuItem(IsCheckItem:=True, Caption:="Show non matching", ToolTip:="Sets whether records that do not match the query (from the find panel) are hidden. If checked find will highlight search results on the scrollbar. Otherwise it will hide records that do not match a query.")>
        FindBehiveInSearchMode

        <MenuGroup(Caption:="Filters")>
        <MenuItem(ImageKey:="filter")>
        FilterEditor

        <MenuItem(IsCheckItem:=True, ImageKey:="MasterFilter", Shortcut:=Shortcut.CtrlShiftF)>
        AutoFilterRow

        <MenuItem(ImageKey:="ClearFilter", BeginGroup:=True)>
        ClearFilter

        <MenuGroup(Caption:="Filter History")>
        <MenuItem(ImageKey:="HistoryItem", BeginGroup:=True)>
        FilterHistory

        <MenuItem(Caption:="Previous", ImageKey:="Prev", ToolTip:="Apply previous filter from the filter history", BeginGroup:=True, Shortcut:=Shortcut.CtrlShiftZ)>
        FilterPrevious

        <MenuItem(Caption:="Next", ImageKey:="Next", ToolTip:="Apply Next filter from the filter history", Shortcut:=Shortcut.CtrlShiftX)>
        FilterNext

        <MenuPage(Caption:="Selection")>
        <MenuGroup(Caption:="Selection Actions")>
        <MenuItem(ImageKey:="Select All", BeginGroup:=True)>
        SelectAll

        <MenuItem(ImageKey:="Clear")>
        ClearSelection

        <MenuGroup(Caption:="Selection Type")>
        <MenuItem(ImageKey:="CheckButtons", IsCheckItem:=True, Shortcut:=Shortcut.CtrlShiftC)>
        CheckBoxSelection

        <MenuGroup(Caption:="Copy row data")>
        <MenuItem(ImageKey:="Copy", Caption:="Copy w/ headers", ToolTip:="Copy values to clipboard with headers.")>
        CopyWithHeaders

        <MenuItem(ImageKey:="Copy", Caption:="Copy w/o headers", ToolTip:="Copy values to clipboard without headers.")>
        CopyWithoutHeaders

        <MenuItem(ImageKey:="Copy", Caption:="Copy formatted w/ headers", ToolTip:="Copy values and cell formating  to clipboard with headers.")>
        <MenuGroup(Caption:="Copy formatted data")>
        CopyFormattedWithHeaders

        <MenuItem(ImageKey:="Copy", Caption:="Copy formatted w/o headers", ToolTip:="Copy values and cell formating to clipboard without headers.")>
        CopyFormattedWithoutHeaders

        <MenuGroup(Caption:="Copy to clipboard")>
        <MenuItem(ImageKey:="Copy", ToolTip:="Default copy command. Copy values to clipboard including or excluding column headers or cell formatting depending on the toolbar selection. You can also copy just values or display text with right click on the grid cells.")>
        Copy

        <MenuItem(Caption:="With Headers", ToolTip:="Check this to copy selection to clipboard with column headers when using default copy (Ctrl+C)", ImageKey:="GridColumnHeader", IsCheckItem:=True, BeginGroup:=True)>
        CopyHeaders

        CopyFormatted

        <MenuGroup(Caption:="Selected rows")>
        <MenuItem(ImageKey:="Preview", Shortcut:=Shortcut.CtrlP)>
        PreviewSelection

        <MenuItem(Caption:="Add to Notes", ImageKey:="Notes", ToolTip:="Append selected text to Notes window")>
        AddToNotesSelectedText

        <MenuItem(Caption:="Add to Notes (row data)", ImageKey:="Notes", ToolTip:="Append selected rows data to Notes window")>
        AddToNotesSelectedRows

        <MenuItem(Caption:="Show in Notepad", ImageKey:="Notes", ToolTip:="Show selected text in Windows Notepad")>
        ShowInNotepad

        <MenuPage(Caption:="Export")>
        <MenuGroup(Caption:="Export Actions")>
        <MenuItem(ToolTip:="Open Save As dialog box. Allow you to export data to various file formats including MS Excel (xlsx), TSV, CSV, PDF, MS Word, HTML, etc.")>
        SaveAs

        <MenuItem(ImageKey:="Share", ToolTip:="Open file sharing wizard. Allow you to share exported data on various services.")>
        Share

        <MenuItem(ImageKey:="SendMail", Caption:="Send by email", ToolTip:="Open default email client and attach the Excel document to the e-mail note.")>
        SendMail

        <MenuItem(Caption:="Print", ToolTip:="Open printing dialog.", BeginGroup:=True)>
        Print

        <MenuItem(Caption:="Print Preview", ToolTip:="Open Print Preview window. Allows you to view what a printed version of the document would look like on the screen before printing a hard copy or save as some document format such as PDF, MS Word, HTML, MHT, etc.")>
        PrintPreview

        ''' <summary>
        ''' Only a menu check state: ExecuteCommand does nothing for it, and UpdateMenuStates does
        ''' not set it.
        ''' </summary>
        <MenuGroup(Caption:="Export Options")>
        <MenuItem(Caption:="Current View Only", IsCheckItem:=True, Checked:=False, ToolTip:="If this item is checked, export commands will export only the data from the current view (ex. visible columns, groups, summary fields, sorting, etc.). If not checked, raw data from all tabs will be exported in Excel file with multiple sheets (ex. if there are multiple data grid views produced by several queries separated with GO). Both options are useful and create differently formatted Excel file even for a single sheet, so use the one you prefer.")>
        CurrentViewOnly

        ''' <summary>
        ''' ExecuteCommand toggles PrintSelectedRowsOnly on the active view, but UpdateMenuStates
        ''' does not read that value back into the check item.
        ''' </summary>
        <MenuItem(Caption:="Selection Only", IsCheckItem:=True, Checked:=False, ToolTip:="Check this to export only selected rows/cells. If Not checked entire data grid Is exported.")>
        SaveSelectionOnly

        <MenuPage(Caption:="Behavior")>
        <MenuGroup(Caption:="Columns And Cells Behavior")>
        <MenuItem(IsCheckItem:=True, ImageKey:="Edit")>
        EditMode

        <MenuItem(IsCheckItem:=True, BeginGroup:=True, ImageKey:="Clip", ToolTip:="Large text in text cells is truncated to a few lines if checked (better readability). Otherwise entire text will be displayed in text cells.")>
        TruncateLargeText

        <MenuItem(IsCheckItem:=True, BeginGroup:=True, ToolTip:="Highlight errors and lines with exceptions in the text cells. Also highlights file paths, URLs, hashtags (words that begins with #) and render text with simple HTML tags (<b></b>, <i></i>, <u></u>,<color=#00FF00></color>, etc.)")>
        HighlightCellText

        <MenuItem(IsCheckItem:=True, ImageKey:="MergeTableCells", Shortcut:=Shortcut.CtrlM)>
        CellMerge

        <MenuItem(ImageKey:="SelectTableRow", IsCheckItem:=True, Checked:=False, BeginGroup:=True)>
        SingleRowSelection

        <MenuItem(ImageKey:="SelectTableCell", IsCheckItem:=True, Checked:=False)>
        CellSelection

        <MenuItem(IsCheckItem:=True, ImageKey:="TableAutoFitWindow", BeginGroup:=True)>
        ColumnAutoWidth

        <MenuItem(IsCheckItem:=True, ImageKey:="TableAutoFitContents")>
        RowAutoHeight

        <MenuItem(BeginGroup:=True, ImageKey:="MouseMode", ToolTip:="On double click on a grid row a system command will be started by using this command line string. By default the row preview windows is shown.")>
        DoubleClickCommand

        <MenuPage(Caption:="View")>
        <MenuGroup(Caption:="View Layout")>
        <MenuItem(ImageKey:="Clear", ToolTip:="Refresh dataset, clear all formatting, reset and auto-size columns")>
        ClearLayout

        <MenuItem(ToolTip:="Clears all formatting for columns and rows.")>
        ClearFormattingRules

        <MenuGroup(Caption:="View Properties")>
        <MenuItem(IsCheckItem:=True, ImageKey:="Header")>
        ColumnHeaders

        <MenuItem(IsCheckItem:=True, ImageKey:="Footer")>
        Footer

        <MenuItem(IsCheckItem:=True, ImageKey:="RowIndex")>
        RowIndicator

        <MenuGroup(Caption:="Rows And Lines View")>
        <MenuItem(IsCheckItem:=True, ImageKey:="GridBandedRows")>
        OddEvenRow

        <MenuItem(IsCheckItem:=True, ImageKey:="GridHorizontalLines")>
        HorizontalLines

        <MenuItem(IsCheckItem:=True, ImageKey:="GridVerticalLines")>
        VerticalLines

        <MenuItem(IsCheckItem:=True, ImageKey:="Actions_Bookmark")>
        ScrollBarAnnotations

        <MenuGroup(Caption:="Group Panel")>
        <MenuItem(IsCheckItem:=True, ImageKey:="Group", BeginGroup:=True, Shortcut:=Shortcut.CtrlG)>
        GroupPanel

        <MenuItem(IsCheckItem:=True, ImageKey:="Group", ToolTip:="Check this to display grouping columns within the view; otherwise when grouping is applied, group rows display grouping columns' values")>
        GroupedColumns

        <MenuItem(IsCheckItem:=True, ImageKey:="Footer")>
        GroupFooter

        <MenuPage(Caption:="Bookmarks")>
        <MenuItem(ImageKey:="Bookmark", Shortcut:=Shortcut.CtrlF2)>
        ToggleBookmarks

        <MenuItem(ImageKey:="error", BeginGroup:=True, Shortcut:=Shortcut.CtrlE)>
        MarkError

        <MenuItem(ImageKey:="warning", Shortcut:=Shortcut.CtrlW)>
        MarkWarning

        <MenuItem(ImageKey:="question", Shortcut:=Shortcut.CtrlQ)>
        MarkQuestion

        <MenuItem(ImageKey:="success", Shortcut:=Shortcut.CtrlR)>
        MarkSuccess

        <MenuItem(ImageKey:="ClearBookmarks", BeginGroup:=True)>
        ClearBookmarks

        <MenuItem(Caption:="Previous", ImageKey:="PreviousBookmark", Shortcut:=Shortcut.ShiftF2, BeginGroup:=True)>
        <MenuGroup(Caption:="Bookmark Navigation")>
        PreviousBookmark

        <MenuItem(Caption:="Next", ImageKey:="NextBookmark", Shortcut:=Shortcut.F2)>
        NextBookmark
    End Enum

    ''' <summary>
    ''' Uses the selected rows, or the focused row when none are selected, and toggles the plain
    ''' (Transparent) bookmark on them.
    ''' </summary>
    Public Sub ToggleBookmarkSelection()
        Dim sr As Integer() = Me.ActiveView.GetSelectedRows
        If sr.Count = 0 Then
            sr = {Me.ActiveView.FocusedRowHandle}
        End If
        ToggleBookmarks(sr, Drawing.Color.Transparent)
    End Sub

    ''' <summary>
    ''' A plain-bookmarked row is removed from every color set of the active view; any other row is
    ''' bookmarked through ToggleRowColor, which also drops other colors.
    ''' </summary>
    Public Sub ToggleBookmark(rhandle As Integer)
        If IsRowBookamrked(Me.ActiveView, rhandle) Then
            For Each rhandles In BookmarkRowColors
                rhandles.Value.Remove(Me.ActiveView.GetDataSourceRowIndex(rhandle))
            Next
        Else
            ToggleRowColor(rhandle, Drawing.Color.Transparent)
        End If
        RefreshView()
    End Sub
    ''' <summary>
    ''' Changing the map alone does not repaint, so the annotations are recalculated and
    ''' LayoutChanged redraws row styles and indicators.
    ''' </summary>
    Public Sub RefreshView()
        Me.ActiveView.RefreshScrollAnnotations(DevExpress.XtraEditors.Annotations.ScrollAnnotationKind.All)

        Me.ActiveView.LayoutChanged()
    End Sub

    ''' <summary>
    ''' The row's data-source index is removed from every other color first, then toggled in
    ''' markColor. For example, index 5 marked Warning and toggled with Error moves to Error;
    ''' toggling Error again removes it, leaving the row unmarked.
    ''' </summary>
    Public Sub ToggleRowColor(rowHandle As Integer, markColor As Drawing.Color)
        'Toggle existing bookmark on the row with some other color 
        'to reset it's color with the one provided method call (or remove bookmark if the same color is used)
        For Each kvp In BookmarkRowColors
            If kvp.Key = markColor Then
                Continue For
            End If

            kvp.Value.Remove(Me.ActiveView.GetDataSourceRowIndex(rowHandle))
        Next

        If Not BookmarkRowColors.ContainsKey(markColor) Then
            BookmarkRowColors(markColor) = New HashSet(Of Integer)
        End If
        If BookmarkRowColors(markColor).Contains(Me.ActiveView.GetDataSourceRowIndex(rowHandle)) Then
            BookmarkRowColors(markColor).Remove(Me.ActiveView.GetDataSourceRowIndex(rowHandle))
        Else
            BookmarkRowColors(markColor).Add(Me.ActiveView.GetDataSourceRowIndex(rowHandle))
        End If

        RefreshView()
    End Sub
    ''' <summary>
    ''' Removes the given rows from every color set of the active view, after turning each handle
    ''' into its data-source index.
    ''' </summary>
    Public Sub ClearBookmarks(sr() As Integer)
        For Each row In sr
            For Each rhandles In BookmarkRowColors
                rhandles.Value.Remove(Me.ActiveView.GetDataSourceRowIndex(row))
            Next
        Next

        RefreshView()
    End Sub

    ''' <summary>
    ''' Applies the ToggleRowColor rule to each row on its own and repaints once at the end; Nothing
    ''' or empty input does nothing. Mixed input splits: with Error, a row already marked Error
    ''' becomes unmarked, while an unmarked row becomes Error.
    ''' </summary>
    Public Sub ToggleBookmarks(sr() As Integer, markColor As Drawing.Color)
        If sr Is Nothing OrElse sr.Count = 0 Then
            Return
        End If

        For Each row In sr
            'Toggle existing bookmark on the row with some other color 
            'to reset it's color with the one provided method call (or remove bookmark if the same color is used)
            For Each kvp In BookmarkRowColors
                If kvp.Key = markColor Then
                    Continue For
                End If

                kvp.Value.Remove(Me.ActiveView.GetDataSourceRowIndex(row))
            Next
            If Not BookmarkRowColors.ContainsKey(markColor) Then
                BookmarkRowColors(markColor) = New HashSet(Of Integer)
            End If
            If BookmarkRowColors(markColor).Contains(Me.ActiveView.GetDataSourceRowIndex(row)) Then
                BookmarkRowColors(markColor).Remove(Me.ActiveView.GetDataSourceRowIndex(row))
            Else
                BookmarkRowColors(markColor).Add(Me.ActiveView.GetDataSourceRowIndex(row))
            End If
        Next

        RefreshView()
    End Sub

    ''' <summary>
    ''' Falls back to the focused row when nothing is selected, like ToggleBookmarkSelection.
    ''' </summary>
    Public Sub ToggleSelectedRowsColor(markColor As Drawing.Color)
        Dim sr As Integer() = Me.ActiveView.GetSelectedRows
        If sr.Count = 0 Then
            sr = {Me.ActiveView.FocusedRowHandle}
        End If
        ToggleBookmarks(sr, markColor)
    End Sub

    ''' <summary>
    ''' Column moves in the main GridView notify layout listeners with False; subscriber exceptions
    ''' are swallowed.
    ''' </summary>
    Private Sub GridView_ColumnPositionChanged(sender As Object, e As EventArgs) Handles GridView.ColumnPositionChanged
        Try
            RaiseEvent GridLayoutChanged(Me, False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The end of grouping in the main GridView notifies layout listeners with False; subscriber
    ''' exceptions are swallowed.
    ''' </summary>
    Private Sub GridView_EndGrouping(sender As Object, e As EventArgs) Handles GridView.EndGrouping
        Try
            RaiseEvent GridLayoutChanged(Me, False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Closes and disposes hidden pivot windows, including those the user closed, which were only
    ''' hidden, and leaves visible ones open. Then the data source is cleaned. Errors are rethrown
    ''' only with a debugger attached.
    ''' </summary>
    Private Sub DataGridControl_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Try
            If Me.m_PivotGrids IsNot Nothing Then
                For Each pgrid In Me.m_PivotGrids
                    If pgrid IsNot Nothing AndAlso pgrid.Visible = False Then
                        pgrid.Close()
                        pgrid.Dispose()
                    End If
                Next
            End If

            Me.CleanDataSourceMemory()
        Catch ex As Exception
            If Diagnostics.Debugger.IsAttached Then Throw
        End Try
    End Sub
    ''' <summary>
    ''' When DisposeDataSource is True and something is bound, a DataSet or DataTable is first
    ''' cleared of rows and any IDisposable source is then disposed. It runs before a different
    ''' source is bound and on dispose. Exceptions are swallowed, so cleanup never blocks binding or
    ''' disposal.
    ''' </summary>
    Private Sub CleanDataSourceMemory()

        Try
            If Me.DisposeDataSource AndAlso Me.GridControl.DataSource IsNot Nothing Then
                If Me.GridControl.DataSource IsNot Nothing AndAlso TypeOf Me.GridControl.DataSource Is DataSet Then
                    DirectCast(Me.GridControl.DataSource, DataSet).Clear()
                ElseIf Me.GridControl.DataSource IsNot Nothing AndAlso TypeOf Me.GridControl.DataSource Is DataTable Then
                    DirectCast(Me.GridControl.DataSource, DataTable).Clear()
                End If

                If Me.GridControl.DataSource IsNot Nothing AndAlso TypeOf Me.GridControl.DataSource Is IDisposable Then
                    DirectCast(Me.GridControl.DataSource, IDisposable).Dispose()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
