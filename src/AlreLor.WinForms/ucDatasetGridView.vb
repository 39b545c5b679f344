' Shows one or more data grids, one per tab, built from whatever is assigned to DataSource: a
' DataSet gives a tab per table, a list of SqlDataSource objects gives a tab per query, and any
' other object gives a single tab. Each grid is a DataGridControl kept both in its tab page's Tag
' and in AllGrids, and all grids share one filter-history form. They also share one ribbon, whose
' check items mirror the options of the grid on the selected tab. Ribbon clicks arrive as command
' names: save, print, preview, share and mail are handled here across the grids, and the rest go
' to the active grid. Saved grid layouts are kept per grid caption and reapplied when a DataSet or
' query list is loaded, and reassigning DataSource or disposing the control first clears and
' disposes the previous source when DisposeDataSource is set.
Imports System.Data.OleDb
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Button

Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraListView
Imports DevExpress.XtraRichEdit
Imports DevExpress.DataAccess.Json
Imports DevExpress.XtraTab
Imports DevExpress.XtraPrinting
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraPrintingLinks
Imports DevExpress.Export
Imports DevExpress.DataAccess.Sql
Imports AlreLor.WinForms.Misc
Imports AlreLor.Utilities
Imports AlreLor.Extensions

Public Class ucDatasetGridView
    ''' <summary>
    ''' Created by CreateRibbon from the DataGridControl.ToolbarCommands enum; UpdateRibbonStates
    ''' looks up its check items by the enum's integer value.
    ''' </summary>
    Public Ribbon As DevExpress.XtraBars.Ribbon.RibbonControl = Nothing
    ''' <summary>
    ''' When False, Print and PrintPreview go to the active grid alone instead of building one
    ''' composite document from every visible grid.
    ''' </summary>
    Public Property UsePrintingSystem As Boolean = True
    ''' <summary>
    ''' Read only while grids are being built, so a change takes effect on the next DataSource load.
    ''' </summary>
    Public Property ShowFindPanelOnView As Boolean = True
    ''' <summary>
    ''' Read only by the DataSet loader. A table with parent relations gets a tab that is hidden
    ''' when this is False, which also leaves it out of GetVisibleGrids and so out of printing and
    ''' the PDF, RTF, DOCX and text exports.
    ''' </summary>
    Public Property ShowRelationshipChildTables As Boolean = True
    Private m_frmFilterHistory As frmGridFiltersHistory = Nothing



    ''' <summary>
    ''' Builds the ribbon and a placeholder grid captioned "Data", so the control shows an empty
    ''' grid before any DataSource is assigned; the next load replaces it through DeleteAllGrids.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Tabs sit at the bottom; the header itself stays hidden until a load produces more than
        ' one page.
        XtraTabControl1.HeaderLocation = TabHeaderLocation.Bottom
        CreateRibbon()
        AddEmptyGrid()

    End Sub

    ''' <summary>
    ''' Counts all tab pages, hidden child-table pages included, which matches the number of grids
    ''' in AllGrids.
    ''' </summary>
    Public ReadOnly Property ViewsCount As Integer
        Get
            Return XtraTabControl1.TabPages.Count
        End Get
    End Property

    ''' <summary>
    ''' Created on first use and then handed to every grid the load methods build, so all tabs share
    ''' a single filter history form.
    ''' </summary>
    Protected ReadOnly Property frmFilterHistory As frmGridFiltersHistory
        Get
            If Me.m_frmFilterHistory Is Nothing Then
                Me.m_frmFilterHistory = New frmGridFiltersHistory
            End If
            Return Me.m_frmFilterHistory
        End Get
    End Property


    ''' <summary>
    ''' Controls whether CleanDataSourceMemory clears and disposes the old source when DataSource
    ''' changes or the control is disposed; set it to False when the caller still needs the data.
    ''' </summary>
    Public Property DisposeDataSource As Boolean = True
    Private m_DataSet As Object = Nothing

    ''' <summary>
    ''' The setter picks the loader by runtime type, testing for a DataSet first, then for a List(Of
    ''' SqlDataSource), and otherwise treating the value as a single object. It refreshes the ribbon
    ''' afterwards.
    ''' </summary>
    Public Property DataSource As Object
        Get
            Return m_DataSet
        End Get
        Set(value As Object)
            ' Cleanup runs before m_DataSet is replaced because CleanDataSourceMemory acts on the
            ' current DataSource value; reversing the order would dispose the new source instead.
            ' Assigning the same object again skips cleanup but still rebuilds every grid.
            If value IsNot m_DataSet Then
                CleanDataSourceMemory()
            End If
            If value IsNot Nothing Then
                m_DataSet = value
                If TypeOf value Is DataSet Then
                    LoadDataSet(DirectCast(value, DataSet))
                ElseIf TypeOf value Is List(Of SqlDataSource) Then
                    LoadDataSet(DirectCast(value, List(Of SqlDataSource)))
                Else
                    LoadDataObject(value)
                End If
                UpdateRibbonStates()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns grids in tab order for pages whose PageVisible is True, which is what the composite
    ''' printing link prints. Every page is expected to carry its grid in Tag, and a visible page
    ''' without one throws.
    ''' </summary>
    Public Function GetVisibleGrids() As List(Of DataGridControl)
        Dim result As New List(Of DataGridControl)
        For Each p As XtraTabPage In XtraTabControl1.TabPages
            If p.PageVisible Then
                If p.Tag Is Nothing Then
                    Throw New NullReferenceException("DEBUG: p.tag can't be null it has to be ucDataRridRbnCtl object")
                End If
                result.Add(DirectCast(p.Tag, DataGridControl))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reads the grid stored in the selected page's Tag, or Nothing when no page is selected. The
    ''' setter selects the page whose Tag is that exact grid instance and silently ignores Nothing
    ''' or a grid that is not on any page.
    ''' </summary>
    Public Property ActiveGridControl As DataGridControl
        Get
            Return DirectCast(XtraTabControl1?.SelectedTabPage?.Tag, DataGridControl)
        End Get
        Set(value As DataGridControl)
            If value IsNot Nothing Then
                For Each p As XtraTabPage In XtraTabControl1.TabPages
                    If value Is p.Tag Then
                        XtraTabControl1.SelectedTabPage = p
                        Return
                    End If
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the active view of the selected tab's grid. The setter finds the page holding the
    ''' view's GridControl, selects it and makes that view the grid's focused view; a view whose
    ''' grid is not on any page is ignored.
    ''' </summary>
    Public Property ActiveGridView As GridView
        Get
            Return DirectCast(XtraTabControl1?.SelectedTabPage?.Tag, DataGridControl)?.ActiveView
        End Get
        Set(value As GridView)
            If value IsNot Nothing Then
                For Each p As XtraTabPage In XtraTabControl1.TabPages
                    If value.GridControl Is p.Tag Then
                        XtraTabControl1.SelectedTabPage = p
                        value.GridControl.FocusedView = value
                        Return
                    End If
                Next
            End If
        End Set
    End Property


    ''' <summary>
    ''' Used only by the constructor. Unlike the load methods it does not call DeleteAllGrids first,
    ''' so it expects an empty tab control.
    ''' </summary>
    Private Sub AddEmptyGrid()
        Try
            Me.XtraTabControl1.ShowTabHeader = DevExpress.Utils.DefaultBoolean.False
            XtraTabControl1.SuspendLayout()

            Dim tpage As Control = XtraTabControl1.TabPages.Add()
            tpage.Margin = New Padding(0)

            Dim grdReport As New DataGridControl

            grdReport.Caption = "Data"
            grdReport.frmFilterHistory = Me.frmFilterHistory
            grdReport.Dock = DockStyle.Fill
            grdReport.DataSource = Nothing
            tpage.Tag = grdReport
            grdReport.DoubleClickCommandString = Me.DoubleClickCommandString
            tpage.Controls.Add(grdReport)
            ' These two handlers are exactly the ones DeleteAllGrids detaches before disposing
            ' each grid.
            AddHandler grdReport.GridLayoutChanged, AddressOf Me.grdReport_GridLayoutChanged
            AddHandler grdReport.CreateRowIndicatorContextMenuEvent, AddressOf Me.grdReport_CreateRowIndicatorContextMenuEvent


            If ShowFindPanelOnView Then
                grdReport.ActiveView.ShowFindPanel()
            End If
            AllGrids.Add(grdReport)
            grdReport.AutoResizeAndFormatColumns()


            tpage.Tag = grdReport
            'add newly created page and controls to the collection in the parent 
            tpage.Controls.Add(grdReport)
        Finally
            XtraTabControl1.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Shows an arbitrary object in a single grid with the tab header hidden, after removing any
    ''' existing grids.
    ''' </summary>
    Private Sub LoadDataObject(d As Object)
        Try
            Me.XtraTabControl1.ShowTabHeader = DevExpress.Utils.DefaultBoolean.False
            XtraTabControl1.SuspendLayout()
            DeleteAllGrids()
            Dim tpage As XtraTabPage = XtraTabControl1.TabPages.Add()
            tpage.Margin = New Padding(0)

            Dim grdReport As New DataGridControl

            ' The caption comes from the object's ToString and falls back to "Table 1" when that
            ' is Nothing or blank; the caption also becomes the sheet name in an Excel export.
            grdReport.Caption = If(d IsNot Nothing, d.ToString(), Nothing)
            If String.IsNullOrWhiteSpace(grdReport.Caption) Then
                grdReport.Caption = "Table 1"
            End If
            grdReport.frmFilterHistory = Me.frmFilterHistory
            grdReport.Dock = DockStyle.Fill
            grdReport.DataSource = d
            tpage.Tag = grdReport
            grdReport.DoubleClickCommandString = Me.DoubleClickCommandString
            ' A SqlDataSource can hold several queries; only the first query's rows are bound
            ' here, by naming that query as the grid's DataMember.
            If TypeOf d Is SqlDataSource Then
                grdReport.GridControl.DataMember = DirectCast(d, SqlDataSource).Queries(0).Name

            End If
            tpage.Controls.Add(grdReport)
            AddHandler grdReport.GridLayoutChanged, AddressOf Me.grdReport_GridLayoutChanged
            AddHandler grdReport.CreateRowIndicatorContextMenuEvent, AddressOf Me.grdReport_CreateRowIndicatorContextMenuEvent


            If ShowFindPanelOnView Then
                grdReport.ActiveView.ShowFindPanel()
            End If
            AllGrids.Add(grdReport)
            grdReport.AutoResizeAndFormatColumns()
        Finally
            XtraTabControl1.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Holds every grid in the order its page was added, hidden ones included. Excel exports,
    ''' RowCount, ClearLayout and DeleteAllGrids walk this list rather than the tab pages.
    ''' </summary>
    Public ReadOnly Property AllGrids As New List(Of DataGridControl)

    ''' <summary>
    ''' Builds one tab and grid per DataTable, in table order. Layout is suspended for the whole
    ''' rebuild and resumed in Finally even if a table fails to load.
    ''' </summary>
    Private Sub LoadDataSet(ds As DataSet)
        Try
            Me.XtraTabControl1.ShowTabHeader = DevExpress.Utils.DefaultBoolean.False
            XtraTabControl1.SuspendLayout()
            DeleteAllGrids()

            ' i counts every table, so unnamed tables are numbered by position: tables named "",
            ' "Customers", "" get tabs "Table 1", "Customers", "Table 3".
            Dim i As Integer = 1
            For Each d As DataTable In ds.Tables
                Dim tpage As XtraTabPage = XtraTabControl1.TabPages.Add()
                tpage.Margin = New Padding(0)
                If String.IsNullOrWhiteSpace(d.TableName) Then
                    tpage.Text = "Table " & i.ToString
                Else
                    tpage.Text = d.TableName
                End If

                Dim grdReport As New DataGridControl
                grdReport.frmFilterHistory = Me.frmFilterHistory
                ' The caption is the raw TableName even when the tab shows a generated "Table N"
                ' text, so saved layouts and Excel sheet names use the TableName.
                grdReport.Caption = d.TableName
                grdReport.Dock = DockStyle.Fill
                grdReport.DataSource = d
                grdReport.DoubleClickCommandString = Me.DoubleClickCommandString
                ' A ribbon refresh requested by the grid itself; any failure in it is swallowed so
                ' the grid's event is not broken by ribbon state.
                AddHandler grdReport.UpdateToolbarCommands, Sub(sender)
                                                                Try
                                                                    UpdateRibbonStates()
                                                                Catch ex As Exception

                                                                End Try
                                                            End Sub
                tpage.Tag = grdReport
                ' The tooltip summarises the table: its name, its column and row counts at load
                ' time, and whether it has child or parent relations.
                tpage.Tooltip = $"Table name: {tpage.Text}{vbNewLine}Columns: {d.Columns.Count}{vbNewLine}Rows {d.Rows.Count}{vbNewLine}Have child relations: {d.ChildRelations.Count > 0}{vbNewLine}Have parent relations: {d.ParentRelations.Count > 0}"
                'add newly created page and controls to the collection in the parent 
                tpage.Controls.Add(grdReport)
                grdReport.DoubleClickCommandString = Me.DoubleClickCommandString
                AddHandler grdReport.GridLayoutChanged, AddressOf Me.grdReport_GridLayoutChanged
                AddHandler grdReport.CreateRowIndicatorContextMenuEvent, AddressOf Me.grdReport_CreateRowIndicatorContextMenuEvent
                If ShowFindPanelOnView Then
                    grdReport.ActiveView.ShowFindPanel()
                End If
                Me.AllGrids.Add(grdReport)
                ' A table with parent relations is a child table. Its page is still created and
                ' kept in AllGrids but is hidden unless ShowRelationshipChildTables is True. For
                ' example, Orders and OrderLines with OrderLines as the child give two pages, and
                ' only Orders is visible when the flag is False.
                If d.ParentRelations.Count > 0 Then
                    tpage.PageVisible = Me.ShowRelationshipChildTables
                End If
                ' When m_GridLayouts is Nothing the null-conditional yields Nothing, and If(...,
                ' False) treats that as no saved layout. Layouts are keyed by grid caption, so a
                ' saved layout is reapplied only to a table of the same name.
                If If(m_GridLayouts?.ContainsKey(grdReport.Caption), False) Then
                    Try
                        Dim layouString As String = m_GridLayouts(grdReport.Caption)
                        If Not String.IsNullOrWhiteSpace(layouString) Then
                            grdReport.GridLayout = layouString
                        End If
                    Catch ex As Exception
                        ' A layout string that cannot be applied is ignored and the grid keeps its
                        ' default layout; the error is reported only when a debugger is attached.
                        If Debugger.IsAttached Then
                            GlobalProperties.ExceptionHandler.HandleDebugException(ex)
                        End If
                    End Try

                End If

                grdReport.AutoResizeAndFormatColumns()
                i += 1
            Next
            ' The header appears only with more than one page, and hidden child pages count toward
            ' this.
            If XtraTabControl1.TabPages.Count > 1 Then
                Me.XtraTabControl1.ShowTabHeader = DevExpress.Utils.DefaultBoolean.[True]
            End If

        Finally
            XtraTabControl1.ResumeLayout()

        End Try


    End Sub

    ''' <summary>
    ''' Detaches the two named handlers before disposing each grid, so disposed grids stop routing
    ''' those events here. It then empties both the tab pages and AllGrids, which keeps the two in
    ''' step.
    ''' </summary>
    Private Sub DeleteAllGrids()
        For Each gc As DataGridControl In Me.AllGrids
            RemoveHandler gc.GridLayoutChanged, AddressOf Me.grdReport_GridLayoutChanged
            RemoveHandler gc.CreateRowIndicatorContextMenuEvent, AddressOf Me.grdReport_CreateRowIndicatorContextMenuEvent
            gc.Dispose()
        Next
        XtraTabControl1.TabPages.Clear()
        AllGrids.Clear()
    End Sub

    ''' <summary>
    ''' Builds one tab per query across all sources, in list order. Each grid binds the whole
    ''' SqlDataSource and selects its query through DataMember.
    ''' </summary>
    Private Sub LoadDataSet(ds As List(Of SqlDataSource))
        Try
            Me.XtraTabControl1.ShowTabHeader = DevExpress.Utils.DefaultBoolean.False
            XtraTabControl1.SuspendLayout()
            DeleteAllGrids()

            Dim i As Integer = 1
            For Each d As SqlDataSource In ds
                If TypeOf d Is SqlDataSource Then
                    For Each query In DirectCast(d, DevExpress.DataAccess.Sql.SqlDataSource).Queries
                        Dim tpage As XtraTabPage = XtraTabControl1.TabPages.Add()
                        tpage.Margin = New Padding(0)
                        ' The tab text comes from the source Name, not the query name, so every
                        ' query of one source shares a caption. A source named "Main" with two
                        ' queries gives two tabs both captioned "Main"; they share one
                        ' saved-layout key and get the sheet names "Main" and "Main (2)" in Excel.
                        If String.IsNullOrWhiteSpace(d.Name) Then
                            tpage.Text = "Table " & i.ToString
                        Else
                            tpage.Text = d.Name
                        End If

                        Dim grdReport As New DataGridControl
                        grdReport.frmFilterHistory = Me.frmFilterHistory
                        grdReport.Caption = tpage.Text
                        grdReport.Dock = DockStyle.Fill
                        grdReport.DataSource = d
                        grdReport.GridControl.DataMember = query.Name
                        AddHandler grdReport.UpdateToolbarCommands, Sub(sender)
                                                                        Try
                                                                            UpdateRibbonStates()
                                                                        Catch ex As Exception

                                                                        End Try
                                                                    End Sub
                        tpage.Tag = grdReport
                        tpage.Controls.Add(grdReport)
                        grdReport.DoubleClickCommandString = Me.DoubleClickCommandString
                        AddHandler grdReport.GridLayoutChanged, AddressOf Me.grdReport_GridLayoutChanged
                        AddHandler grdReport.CreateRowIndicatorContextMenuEvent, AddressOf Me.grdReport_CreateRowIndicatorContextMenuEvent

                        If ShowFindPanelOnView Then
                            grdReport.ActiveView.ShowFindPanel()
                        End If
                        Me.AllGrids.Add(grdReport)

                        If If(m_GridLayouts?.ContainsKey(grdReport.Caption), False) Then
                            Try
                                Dim layouString As String = m_GridLayouts(grdReport.Caption)
                                If Not String.IsNullOrWhiteSpace(layouString) Then
                                    grdReport.GridLayout = layouString
                                End If
                            Catch ex As Exception
                                If Debugger.IsAttached Then
                                    GlobalProperties.ExceptionHandler.HandleDebugException(ex)
                                End If
                            End Try

                        End If

                        grdReport.AutoResizeAndFormatColumns()
                        ' i advances per query, so an unnamed source with two queries followed by
                        ' another unnamed source gives "Table 1", "Table 2" and "Table 3".
                        i += 1
                    Next
                End If

            Next
            If XtraTabControl1.TabPages.Count > 1 Then
                Me.XtraTabControl1.ShowTabHeader = DevExpress.Utils.DefaultBoolean.[True]
            End If

        Finally
            XtraTabControl1.ResumeLayout()

        End Try


    End Sub

    ''' <summary>
    ''' Used as the default file name for SaveAs, the share wizard and the mail attachment, after
    ''' invalid file-name characters are replaced by spaces.
    ''' </summary>
    Public Property Caption As String = "Dataset View"


    ''' <summary>
    ''' Copied into each grid when it is created; changing it later does not reach grids that are
    ''' already built.
    ''' </summary>
    Public Property DoubleClickCommandString As String = Nothing

    ''' <summary>
    ''' When True, Save and PrintPreview act on the active grid only, and the CurrentViewOnly ribbon
    ''' check mirrors it; Print does not read it.
    ''' </summary>
    Public Property ExportCurrentViewOnly As Boolean = False

    ''' <summary>
    ''' Keeps m_GridLayouts in step with each grid. A cleared or blank layout removes the grid's
    ''' caption entry, and the dictionary drops to Nothing once empty so GridLayout then returns
    ''' Nothing. Otherwise the grid's current layout is stored under its caption, so grids that
    ''' share a caption overwrite each other's entry.
    ''' </summary>
    Private Sub grdReport_GridLayoutChanged(sender As Object, bClearLayout As Boolean)
        Try
            Dim data As DataGridControl = DirectCast(sender, DataGridControl)

            If bClearLayout OrElse String.IsNullOrWhiteSpace(data.GridLayout) Then
                m_GridLayouts?.Remove(data.Caption)
                ' When m_GridLayouts is Nothing this comparison yields Nothing, which If treats as
                ' False.
                If m_GridLayouts?.Count = 0 Then
                    m_GridLayouts = Nothing
                End If
            Else
                If m_GridLayouts Is Nothing Then
                    m_GridLayouts = New Dictionary(Of String, String)
                End If
                m_GridLayouts(data.Caption) = data.GridLayout
            End If
        Catch ex As Exception
            ' Outside a debugger a failed update is swallowed, and the outer GridLayoutChanged
            ' event is still raised below.
            If Debugger.IsAttached Then
                Throw
            End If
        End Try

        RaiseEvent GridLayoutChanged(sender)
    End Sub

    ''' <summary>
    ''' Passes a grid's row-indicator menu request straight on to this control's subscribers, so
    ''' they can add items to that menu.
    ''' </summary>
    Private Sub grdReport_CreateRowIndicatorContextMenuEvent(sender As DataGridControl, Menu As DXPopupMenu, rowHandle As Integer)
        RaiseEvent CreateRowIndicatorContextMenuEvent(sender, Menu, rowHandle)
    End Sub

    ''' <summary>
    ''' Writes the grids into one .xlsx file, taking either the whole-DataSet path or the per-grid
    ''' merge described below.
    ''' </summary>
    Private Sub ExportToExcelXlsx(fpath As String, xlsxeo As XlsxExportOptionsEx)
        ' Whole-DataSet export is used only when not saving the selection, the source is a
        ' DataSet and no grid has calculated fields (they are not in the DataSet). Otherwise each
        ' grid is exported and merged sheet by sheet.
        Dim DoCombineGrids2Worksheets = Not ActiveGridControl?.SaveSelectionOnly


        ' When there is no active grid, the line above yields Nothing rather than False. Nothing
        ' AndAlso True stays Nothing, and If treats that as False, so the per-grid path runs. An
        ' unbound column in any grid also forces that path.
        DoCombineGrids2Worksheets = DoCombineGrids2Worksheets AndAlso TypeOf Me.DataSource Is DataSet AndAlso
            Not AllGrids.Any(Function(g) g.ActiveView.Columns.Cast(Of DevExpress.XtraGrid.Columns.GridColumn).Any(Function(c) c.UnboundType <> DevExpress.Data.UnboundColumnType.Bound))
        If DoCombineGrids2Worksheets Then
            ' The code below is better in terms of performance but does not save the totals, as it does not allow to set the XLSX export properties

            CreateExcelFile.CreateExcelDocument(DirectCast(Me.DataSource, DataSet), fpath)

        Else
            ' Each grid in AllGrids, hidden ones included, becomes its own sheet in a new
            ' workbook.
            Dim workbook As New Workbook()
            ' Retrieve the worksheet.
            For Each grv As DataGridControl In Me.AllGrids

                ' Each grid is first exported with the given options to its own temporary file,
                ' which the Finally deletes whether or not the merge succeeds; a failed delete is
                ' ignored.
                Dim tmpFile As String = System.IO.Path.Combine(IO.Path.GetTempPath(), $"lpl{Guid.NewGuid.ToString("N")}.tmp")
                Try

                    ' Export the control to a stream in XLSX format (unformatted).
                    grv.GridControl.ExportToXlsx(tmpFile, xlsxeo)
                    Dim workbookTmp As New Workbook()
                    workbookTmp.LoadDocument(tmpFile, DevExpress.Spreadsheet.DocumentFormat.Xlsx)
                    ' Characters that Excel does not allow in sheet names are replaced by spaces
                    ' and the result is trimmed, so a caption "Sales/Q1" becomes "Sales Q1".
                    Dim sheetname As String = grv.Caption.ReplaceAll("\/?:*[]".ToCharArray, " ").Trim
                    ' Excel limits sheet names to 31 characters.
                    If sheetname.Length > 31 Then
                        sheetname = sheetname.Substring(0, 31)
                    End If
                    ' Sheet names must also be unique (ignoring case): a name already taken gets
                    ' " (2)", " (3)" and so on, cutting the name to keep within 31 characters.
                    Dim baseSheetname As String = sheetname, nameNumber As Integer = 1
                    While workbook.Worksheets.Any(Function(ws) String.Equals(ws.Name, sheetname, StringComparison.OrdinalIgnoreCase))
                        nameNumber += 1
                        ' The suffix length is taken off the base so the result fits in 31
                        ' characters. For a 31-character base, " (2)" is 4 characters, so the
                        ' first 27 are kept. A second grid captioned "Orders" gets "Orders (2)"
                        ' and a third gets "Orders (3)".
                        sheetname = Strings.Left(baseSheetname, 31 - $" ({nameNumber})".Length) & $" ({nameNumber})"
                    End While
                    Dim worksheet As Worksheet = workbook.Worksheets.Add(sheetname)
                    Dim sroucews As Worksheet = workbookTmp.Worksheets(0)
                    ' Copies the cells and formatting of the temporary workbook's first sheet into
                    ' the new sheet; the temporary workbook is disposed once styling is done.
                    worksheet.CopyFrom(sroucews)

                    ' The used range of the copied data becomes an Excel table whose first row is
                    ' the header, styled with a built-in light style and shown without a totals
                    ' row.
                    Dim rangefrom As Range = worksheet.GetDataRange()
                    Dim table As Table = worksheet.Tables.Add(rangefrom, True)
                    table.ShowTotals = False
                    table.Style = workbook.TableStyles.Item(BuiltInTableStyleId.TableStyleLight16)
                    ' Every column in the data range is set to wrap text, align to the top and use
                    ' an 8-point font. Columns and rows are auto-fitted only after this, so the
                    ' fitting measures the wrapped, smaller text.
                    For i = rangefrom.LeftColumnIndex To rangefrom.RightColumnIndex

                        Dim column = worksheet.Columns(i)
                        column.Alignment.WrapText = True
                        column.Alignment.Vertical = SpreadsheetVerticalAlignment.Top
                        If column.Font IsNot Nothing Then
                            worksheet.Columns(i).Font.Size = 8
                        End If
                    Next

                    worksheet.Columns.AutoFit(rangefrom.LeftColumnIndex, rangefrom.RightColumnIndex)
                    worksheet.Rows.AutoFit(rangefrom.TopRowIndex, rangefrom.BottomRowIndex)
                    worksheet.HeaderFooterOptions.DifferentFirst = True   ' and set this to true
                    workbookTmp.Dispose()
                    workbookTmp = Nothing

                Finally
                    Try
                        IO.File.Delete(tmpFile)
                    Catch ex As Exception

                    End Try

                End Try

            Next

            ' A new Workbook starts with one blank worksheet ahead of the added ones. Removing
            ' index 0 drops it and leaves the first grid's sheet as the active one.
            If workbook.Worksheets.Count > 0 Then
                workbook.Worksheets.RemoveAt(0)
            End If
            workbook.Worksheets.ActiveWorksheet = workbook.Worksheets(0)


            ' The export options' document settings only reach the temporary files, so they are
            ' copied onto the merged workbook here. Comments becomes Description and Tags becomes
            ' Keywords.
            workbook.DocumentProperties.Author = xlsxeo.DocumentOptions.Author
            workbook.DocumentProperties.Application = xlsxeo.DocumentOptions.Application
            workbook.DocumentProperties.Company = xlsxeo.DocumentOptions.Company
            workbook.DocumentProperties.Subject = xlsxeo.DocumentOptions.Subject
            workbook.DocumentProperties.Category = xlsxeo.DocumentOptions.Category
            workbook.DocumentProperties.Description = xlsxeo.DocumentOptions.Comments
            workbook.DocumentProperties.Keywords = xlsxeo.DocumentOptions.Tags
            workbook.DocumentProperties.Title = xlsxeo.DocumentOptions.Title
            workbook.SaveDocument(fpath, DevExpress.Spreadsheet.DocumentFormat.Xlsx)

        End If


    End Sub

    ''' <summary>
    ''' Performs the same per-grid merge as the .xlsx export, but through a memory stream. There is
    ''' no temporary file and no table styling, column formatting or auto-fit.
    ''' </summary>
    Private Sub ExportToExcelXls(fpath As String, xlseo As XlsExportOptionsEx)


        Dim workbook As New Workbook()

        ' Retrieve the worksheet.
        For Each grv As DataGridControl In Me.AllGrids

            Using mstream As New IO.MemoryStream()

                grv.GridControl.ExportToXls(mstream, xlseo)
                ' The stream is rewound after writing so LoadDocument reads the export from its
                ' start.
                mstream.Seek(0, IO.SeekOrigin.Begin)

                Dim workbooktmp As New Workbook()
                workbooktmp.LoadDocument(mstream, DevExpress.Spreadsheet.DocumentFormat.Xls)
                Dim sheetname As String = grv.Caption.ReplaceAll("\/?:*[]".ToCharArray, " ").Trim
                If sheetname.Length > 31 Then
                    sheetname = sheetname.Substring(0, 31)
                End If
                ' Follows the same unique-name rule as the .xlsx export: repeated names get "
                ' (2)", " (3)" and so on, kept within 31 characters.
                Dim baseSheetname As String = sheetname, nameNumber As Integer = 1
                While workbook.Worksheets.Any(Function(ws) String.Equals(ws.Name, sheetname, StringComparison.OrdinalIgnoreCase))
                    nameNumber += 1
                    sheetname = Strings.Left(baseSheetname, 31 - $" ({nameNumber})".Length) & $" ({nameNumber})"
                End While
                workbook.Worksheets.Add(sheetname).CopyFrom(workbooktmp.Worksheets(0))
                workbooktmp.Dispose()


            End Using

        Next

        ' Drops the new workbook's initial blank sheet, as in the .xlsx export.
        If workbook.Worksheets.Count > 0 Then
            workbook.Worksheets.RemoveAt(0)
        End If
        workbook.Worksheets.ActiveWorksheet = workbook.Worksheets(0)


        workbook.DocumentProperties.Author = xlseo.DocumentOptions.Author
        workbook.DocumentProperties.Application = xlseo.DocumentOptions.Application
        workbook.DocumentProperties.Company = xlseo.DocumentOptions.Company
        workbook.DocumentProperties.Subject = xlseo.DocumentOptions.Subject
        workbook.DocumentProperties.Category = xlseo.DocumentOptions.Category
        workbook.DocumentProperties.Description = xlseo.DocumentOptions.Comments
        workbook.DocumentProperties.Keywords = xlseo.DocumentOptions.Tags
        workbook.DocumentProperties.Title = xlseo.DocumentOptions.Title
        workbook.SaveDocument(fpath, DevExpress.Spreadsheet.DocumentFormat.Xls)

    End Sub
    ''' <summary>
    ''' Starts from DefaultFileName, or Caption when none is given, with invalid file-name
    ''' characters replaced by spaces. It asks for a path through the common dialogs service and
    ''' passes that path to Save, where the chosen extension decides the format. A cancelled dialog
    ''' returns Nothing and nothing is saved.
    ''' </summary>
    Public Sub SaveAs(Optional DefaultFileName As String = Nothing)
        If DefaultFileName Is Nothing Then
            DefaultFileName = Caption.ReplaceAll(IO.Path.GetInvalidFileNameChars, " ")
        Else
            DefaultFileName = DefaultFileName.ReplaceAll(IO.Path.GetInvalidFileNameChars, " ")
        End If
        Dim filename As String = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService)().ShowSaveFile(DefaultFileName, Services.WinCommonDialogsService.CreateDialogFilter("Excel files (*.xlsx)|*.xlsx", "Excel 2003 files (*.xls)|*.xls",
                               "Tab Separated File (*.tsv)|*.tsv", "Comma Separated File (*.csv)|*.csv",
                               "Portable Document Format (*.pdf)|*.pdf",
                               "Word file (*.docx)|*.docx",
                               "HTML file (*.html)|*.html", "Web Archive, single file (*.mht)|*.mht",
                               "Rich Text Format (*.rtf)|*.rtf", "Text File (*.txt)|*.txt", "All files (*.*)|*.*"), Nothing, 0)
        If filename IsNot Nothing Then
            Save(filename)
        End If

    End Sub

    ''' <summary>
    ''' Builds a composite link on the caller's PrintingSystem with two links per visible grid in
    ''' tab order: a header link that draws the grid caption, then the grid's own printable link.
    ''' The caller owns the printing system and must create or export the document.
    ''' </summary>
    Public Function CreateCompositePrintingLink(printSystem As PrintingSystem) As CompositeLink

        Dim comp As New CompositeLink(printSystem)
        For Each data As DataGridControl In Me.GetVisibleGrids()

            Dim headerLink As New Link(printSystem)
            ' Each header draws a text brick as wide as the page holding the grid caption, and the
            ' caption is also set as the brick's anchor name.
            AddHandler headerLink.CreateDetailArea, Sub(s, e)
                                                        Dim captionBrick As TextBrick = TryCast(printSystem.CreateBrick("TextBrick"), TextBrick)
                                                        captionBrick.Text = data.Caption
                                                        captionBrick.Font = New Font("sans serif", 12, FontStyle.Bold)
                                                        captionBrick.BorderWidth = 0
                                                        captionBrick.AnchorName = data.Caption

                                                        captionBrick.HorzAlignment = DevExpress.Utils.HorzAlignment.Near
                                                        captionBrick.Padding = New PaddingInfo(5, 0, 0, 0)
                                                        captionBrick.BackColor = Color.White
                                                        captionBrick.ForeColor = Color.DarkRed

                                                        ' The band height is the measured caption height
                                                        ' plus 15, so a caption 19 units tall gets a 34-unit
                                                        ' band.
                                                        Dim brickHeight As Single = e.Graph.MeasureString(captionBrick.Text, captionBrick.Font).Height + 15
                                                        Dim r As New RectangleF(0, 0, e.Graph.ClientPageSize.Width, brickHeight)
                                                        captionBrick.Rect = r
                                                        e.Graph.DrawBrick(captionBrick)

                                                        e.Graph.PrintingSystem.InsertPageBreak(0)
                                                    End Sub

            ' Create DataGrid link.
            Dim gridLink As New PrintableComponentLink(printSystem)
            gridLink.Component = data.GridControl

            comp.Links.Add(headerLink)
            comp.Links.Add(gridLink)

        Next

        Return comp

    End Function

    ''' <summary>
    ''' Returns silently when the trial has expired. With UsePrintingSystem off or
    ''' ExportCurrentViewOnly on, only the active grid is previewed; otherwise one preview shows
    ''' every visible grid under its caption header.
    ''' </summary>
    Public Sub PrintPreview()

        If GlobalProperties.AppContext.Extensions?.IsTrialExpired Then Return

        If Not Me.UsePrintingSystem OrElse Me.ExportCurrentViewOnly Then
            Me.ActiveGridControl?.PrintPreview()
        Else
            ' The Using block disposes the printing system once the modal preview dialog closes.
            Using printSystem As New PrintingSystem()
                CreateCompositePrintingLink(printSystem).ShowRibbonPreviewDialog(DevExpress.LookAndFeel.UserLookAndFeel.Default)
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Unlike PrintPreview, this ignores ExportCurrentViewOnly; only UsePrintingSystem chooses
    ''' between printing the active grid and printing all visible grids.
    ''' </summary>
    Public Sub Print()
        If GlobalProperties.AppContext.Extensions?.IsTrialExpired Then Return

        If Not Me.UsePrintingSystem Then
            Me.ActiveGridControl?.Print()
        Else
            Using printSystem As New PrintingSystem()

                ' The link is built against printSystem and creates its document there, which
                ' PrintDlg then prints.
                CreateCompositePrintingLink(printSystem).CreateDocument()

                printSystem.PrintDlg()
            End Using
        End If

    End Sub


    ''' <summary>
    ''' Chooses the export from the file extension, compared in lower case. Excel formats include
    ''' every grid, hidden child tables too. RTF, PDF, DOCX and TXT go through the composite link
    ''' and so contain only the visible grids.
    ''' </summary>
    Public Sub Save(fname As String, Optional bReportFileSaved As Boolean = True)
        If GlobalProperties.AppContext.Extensions?.IsTrialExpired Then Return

        Try
            If GlobalProperties.AppForms IsNot Nothing Then
                GlobalProperties.AppForms.StatusBarText = "Saving results file " & fname
            End If
            WorkingIndicator.Current.StartAnimation(Me)
            ' The active grid alone is saved when ExportCurrentViewOnly is set or that grid saves
            ' its selection only. That branch returns early, but the Finally still stops the
            ' working indicator. ActiveGridControl is read here without a null check, so Save
            ' expects a selected tab.
            If Me.ExportCurrentViewOnly OrElse ActiveGridControl.SaveSelectionOnly Then
                ActiveGridControl.Save(fname, bReportFileSaved)
                Return
            Else
                ' Only these extensions produce the multi-grid export. Any other extension (csv,
                ' tsv, html, mht and so on) saves just the active grid, and the saved-file report
                ' comes from that grid's Save.
                If fname.ToLower.EndsWith(".xlsx") Then
                    ExportToExcelXlsx(fname, PrintingHelpers.GetPrintingOptions(fname))
                ElseIf fname.ToLower.EndsWith(".xls") Then
                    ExportToExcelXls(fname, PrintingHelpers.GetPrintingOptions(fname))
                ElseIf fname.ToLower.EndsWith(".rtf") Then
                    ' Each of these builds a fresh composite link over the visible grids and
                    ' exports it with the options for that format.
                    CreateCompositePrintingLink(New PrintingSystem()).ExportToRtf(fname, PrintingHelpers.GetPrintingOptions(fname))
                ElseIf fname.ToLower.EndsWith(".pdf") Then
                    CreateCompositePrintingLink(New PrintingSystem()).ExportToPdf(fname, PrintingHelpers.GetPrintingOptions(fname))
                ElseIf fname.ToLower.EndsWith(".docx") Then
                    CreateCompositePrintingLink(New PrintingSystem()).ExportToDocx(fname, PrintingHelpers.GetPrintingOptions(fname))
                ElseIf fname.ToLower.EndsWith(".txt") Then
                    CreateCompositePrintingLink(New PrintingSystem()).ExportToText(fname, PrintingHelpers.GetPrintingOptions(fname))
                Else
                    ActiveGridControl.Save(fname, bReportFileSaved)
                    bReportFileSaved = False
                End If
            End If
            ' bReportFileSaved is False when Save is called from the share and mail dialogs, which
            ' work on temporary files.
            If bReportFileSaved Then HelpersUI.ReportFileSaved(fname)

        Finally
            WorkingIndicator.Current.StopAnimation()
        End Try

    End Sub

    ''' <summary>
    ''' Offers every format in DataGridControl.SupportedExportFormatsOfDataGrid as a temporary file
    ''' named after Caption. When the wizard invokes a delegate, it runs Save without the saved-file
    ''' report. Any of those temporary files that exist are deleted once the wizard returns, even if
    ''' it throws.
    ''' </summary>
    Private Sub OpenShareDialogBox()
        If GlobalProperties.AppContext.Extensions?.IsTrialExpired Then Return
        Dim filename As String = Me.Caption.Trim().ReplaceAll(System.IO.Path.GetInvalidFileNameChars(), " ")
        Dim fileExports As New List(Of frmFileSharingWizard.FileExportDelegate)
        Try
            Dim tmpFname As String = System.IO.Path.Combine(IO.Path.GetTempPath(), filename)
            For Each fileType In DataGridControl.SupportedExportFormatsOfDataGrid
                fileExports.Add(New frmFileSharingWizard.FileExportDelegate() With {.FilePath = tmpFname & "." & fileType, .ExportDelegate = Sub(f) Me.Save(f, False)})
            Next
            CommonUiDialogs.ShowFileSharingWizard(fileExports, False)
        Finally
            For Each t In fileExports
                If System.IO.File.Exists(t.FilePath) Then
                    System.IO.File.Delete(t.FilePath)
                End If

            Next


        End Try
       
    End Sub


    ''' <summary>
    ''' Saves the grids to a temporary .xlsx file named after Caption, hands it to the email client
    ''' and deletes the file afterwards. Save still applies ExportCurrentViewOnly, so the attachment
    ''' may hold only the active grid.
    ''' </summary>
    Private Sub OpenSendMailDialogBox()
        Dim filename As String = Me.Caption.Trim().ReplaceAll(System.IO.Path.GetInvalidFileNameChars(), " ") & ".xlsx"
        Try
            filename = System.IO.Path.Combine(IO.Path.GetTempPath(), filename)
            Me.Save(filename, False)
            CommonUiDialogs.ShowEmailClient(filename, True)
        Finally
            If System.IO.File.Exists(filename) Then
                System.IO.File.Delete(filename)
            End If

        End Try
    End Sub


    ''' <summary>
    ''' Walks every ToolbarCommands value, and for each one whose MenuItemAttribute marks a check
    ''' item, sets the matching ribbon item's Checked from the active view's options. It returns
    ''' early when there is no active view, and errors are rethrown only under a debugger and
    ''' swallowed otherwise.
    ''' </summary>
    Protected Sub UpdateRibbonStates()
        Try
            If ActiveGridView Is Nothing Then Return

            Dim enumType = GetType(DataGridControl.ToolbarCommands)

            For Each e In [Enum].GetValues(enumType)
                ' The attribute is read by reflection from the enum field of the same name; values
                ' without one, or whose attribute is not a check item, are skipped.
                Dim att As MenuItemAttribute = DirectCast(Attribute.GetCustomAttribute(enumType.GetField([Enum].GetName(enumType, e)), GetType(MenuItemAttribute), True), MenuItemAttribute)
                If att IsNot Nothing AndAlso att.IsCheckItem Then
                    Dim BarItem As DevExpress.XtraBars.BarCheckItem = RibbonMenuHelpers.GetRibonItemById(Ribbon, CInt(e))
                    Select Case CType(e, DataGridControl.ToolbarCommands)
                        ' This item is left unchanged here because its state is not read back from
                        ' the grid.
                        Case DataGridControl.ToolbarCommands.SaveSelectionOnly
                        Case DataGridControl.ToolbarCommands.GroupPanel
                            BarItem.Checked = ActiveGridView.OptionsView.ShowGroupPanel
                        Case DataGridControl.ToolbarCommands.AutoFilterRow
                            BarItem.Checked = ActiveGridView.OptionsView.ShowAutoFilterRow
                        Case DataGridControl.ToolbarCommands.SingleRowSelection
                            BarItem.Checked = Not ActiveGridView.OptionsSelection.MultiSelect
                        Case DataGridControl.ToolbarCommands.CopyHeaders
                            ' VB compares before applying Not, so this is Not (CopyColumnHeaders =
                            ' False), and both True and Default show as checked; HorizontalLines
                            ' and VerticalLines below work the same way.
                            BarItem.Checked = Not ActiveGridView.OptionsClipboard.CopyColumnHeaders = DevExpress.Utils.DefaultBoolean.[False]
                        Case DataGridControl.ToolbarCommands.CopyFormatted
                            BarItem.Checked = ActiveGridView.OptionsClipboard.ClipboardMode = ClipboardMode.Formatted
                        Case DataGridControl.ToolbarCommands.CurrentViewOnly
                            BarItem.Checked = Me.ExportCurrentViewOnly
                        Case DataGridControl.ToolbarCommands.ColumnHeaders
                            BarItem.Checked = ActiveGridView.OptionsView.ShowColumnHeaders
                        Case DataGridControl.ToolbarCommands.Footer
                            BarItem.Checked = ActiveGridView.OptionsView.ShowFooter
                        Case DataGridControl.ToolbarCommands.GroupFooter
                            BarItem.Checked = Not (ActiveGridView.OptionsView.GroupFooterShowMode = GroupFooterShowMode.Hidden)
                        Case DataGridControl.ToolbarCommands.TruncateLargeText
                            ' The multiline editor is looked up by its repository name; if the
                            ' grid has none, the ribbon item keeps its current state.
                            Dim Repo As RepositoryItemMultiLineButtonEdit = CType(ActiveGridView.GridControl.RepositoryItems("textMultilineEdit"), RepositoryItemMultiLineButtonEdit)
                            If Repo Is Nothing Then Continue For
                            BarItem.Checked = Repo.TruncateText
                        Case DataGridControl.ToolbarCommands.HighlightCellText
                            Dim Repo As RepositoryItemMultiLineButtonEdit = CType(ActiveGridView.GridControl.RepositoryItems("textMultilineEdit"), RepositoryItemMultiLineButtonEdit)
                            If Repo Is Nothing Then Continue For
                            BarItem.Checked = Repo.HighlightCellText
                        Case DataGridControl.ToolbarCommands.RowIndicator
                            BarItem.Checked = ActiveGridView.OptionsView.ShowIndicator
                        Case DataGridControl.ToolbarCommands.GroupedColumns
                            BarItem.Checked = ActiveGridView.OptionsView.ShowGroupedColumns
                        Case DataGridControl.ToolbarCommands.OddEvenRow
                            BarItem.Checked = ActiveGridView.OptionsView.EnableAppearanceOddRow
                        Case DataGridControl.ToolbarCommands.HorizontalLines
                            BarItem.Checked = Not ActiveGridView.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.[False]
                        Case DataGridControl.ToolbarCommands.VerticalLines
                            BarItem.Checked = Not ActiveGridView.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.[False]
                        Case DataGridControl.ToolbarCommands.EditMode
                            BarItem.Checked = Not Me.ActiveGridControl.ReadOnly
                        Case DataGridControl.ToolbarCommands.CellMerge
                            BarItem.Checked = ActiveGridView.OptionsView.AllowCellMerge
                        Case DataGridControl.ToolbarCommands.FindBehiveInSearchMode
                            BarItem.Checked = ActiveGridView.OptionsFind.Behavior = DevExpress.XtraEditors.FindPanelBehavior.Search
                        Case DataGridControl.ToolbarCommands.ColumnAutoWidth
                            BarItem.Checked = ActiveGridView.OptionsView.ColumnAutoWidth
                        Case DataGridControl.ToolbarCommands.RowAutoHeight
                            BarItem.Checked = ActiveGridView.OptionsView.RowAutoHeight
                        Case DataGridControl.ToolbarCommands.CheckBoxSelection
                            BarItem.Checked = ActiveGridView.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CheckBoxRowSelect
                        Case DataGridControl.ToolbarCommands.CellSelection
                            BarItem.Checked = ActiveGridView.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect
                        Case DataGridControl.ToolbarCommands.ScrollBarAnnotations
                            BarItem.Checked = ActiveGridView.OptionsScrollAnnotations.ShowCustomAnnotations = DevExpress.Utils.DefaultBoolean.[True]
                        ' A check item without a case here is only logged, and only when a
                        ' debugger is attached.
                        Case Else
                            If System.Diagnostics.Debugger.IsAttached Then
                                GlobalProperties.Logger.Error("There is toolbar check item that is not updated: " & BarItem.Caption, Nothing)
                            End If

                    End Select
                End If
            Next
        Catch ex As Exception
            If Debugger.IsAttached Then Throw
        End Try

    End Sub

    ''' <summary>
    ''' Turns a ribbon command name into a ToolbarCommands value, and an empty or unknown name
    ''' returns without doing anything, not even a ribbon refresh. Save as, print, preview, share
    ''' and mail act on the whole control, while every other command goes to the active grid if
    ''' there is one. The ribbon is refreshed after any command that parsed.
    ''' </summary>
    Public Overloads Sub ExecuteToolbarCommand(cmd As String, Optional ByVal e As ItemClickEventArgs = Nothing)
        If String.IsNullOrEmpty(cmd) Then
            Return
        End If
        Dim cmdType As DataGridControl.ToolbarCommands
        Try
            cmdType = [Enum].Parse(GetType(DataGridControl.ToolbarCommands), cmd)
        Catch exp As ArgumentException
            Return
        End Try

        Dim handled As Boolean = False
        handled = True
        Select Case cmdType
            Case DataGridControl.ToolbarCommands.SaveAs
                Me.SaveAs()
            Case DataGridControl.ToolbarCommands.Print
                Me.Print()
            Case DataGridControl.ToolbarCommands.PrintPreview
                Me.PrintPreview()
            Case DataGridControl.ToolbarCommands.Share
                Me.OpenShareDialogBox()

            Case DataGridControl.ToolbarCommands.SendMail
                Me.OpenSendMailDialogBox()
            Case Else
                handled = False
        End Select
        If Not handled AndAlso (Me.ActiveGridControl IsNot Nothing) Then
            Me.ActiveGridControl.ExecuteCommand(cmdType)
        End If

        UpdateRibbonStates()

    End Sub

    Protected Overridable Sub ToolbarButtonCheckStateChanged(cmd As String, bChecked As Boolean, ByVal e As ItemClickEventArgs)
        If String.IsNullOrEmpty(cmd) Then
            Return
        End If
        ' Unlike ExecuteToolbarCommand, this does not catch an unknown name, so Enum.Parse throws.
        Dim cmdType As DataGridControl.ToolbarCommands = [Enum].Parse(GetType(DataGridControl.ToolbarCommands), cmd)
        Dim handled As Boolean = True

        Select Case cmdType
            Case DataGridControl.ToolbarCommands.CurrentViewOnly
                ' The flag flips on every call and bChecked is not read; the ribbon's state is
                ' re-synced afterwards by UpdateRibbonStates.
                Me.ExportCurrentViewOnly = Not Me.ExportCurrentViewOnly
            Case Else
                handled = False
        End Select

        ' All other check commands are applied by the active grid.
        If Not handled Then
            Me.ActiveGridControl.ExecuteCommand(cmdType)
        End If
        UpdateRibbonStates()

    End Sub


    ''' <summary>
    ''' Skipped in the designer, which leaves Ribbon as Nothing. Command clicks come back through
    ''' ExecuteToolbarCommand and check changes through ToolbarButtonCheckStateChanged.
    ''' </summary>
    Public Sub CreateRibbon()
        If SkinHelpers.IsInDesignMode Then Return
        Ribbon = RibbonMenuHelpers.CreateRibbon(Me, GetType(DataGridControl.ToolbarCommands), AddressOf ExecuteToolbarCommand, AddressOf ToolbarButtonCheckStateChanged)
        Ribbon.Minimized = False
    End Sub

    ''' <summary>
    ''' Switching tabs changes the active view, so the ribbon check states are read again from the
    ''' new view.
    ''' </summary>
    Private Sub XtraTabControl1_SelectedPageChanged(sender As Object, e As TabPageChangedEventArgs) Handles XtraTabControl1.SelectedPageChanged
        Try
            UpdateRibbonStates()
        Catch ex As Exception
            If Debugger.IsAttached Then
                CommonServiceProviders.ExceptionHandler.HandleDebugException(ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Asks each grid in AllGrids, hidden ones included, to reset its own layout.
    ''' </summary>
    Public Sub ClearLayout()
        For Each grd In Me.AllGrids
            grd?.ClearLayout()
        Next


    End Sub

    Private Sub ucDatasetGridView_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        UpdateRibbonStates()
    End Sub

    ''' <summary>
    ''' Removes the grids and then clears and disposes the data source, subject to
    ''' DisposeDataSource; errors are rethrown only under a debugger.
    ''' </summary>
    Private Sub ucDatasetGridView_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        Try
            DeleteAllGrids()
            CleanDataSourceMemory()
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' When DisposeDataSource is set, a DataSet or DataTable is first emptied of rows, then any
    ''' disposable source is disposed and a full garbage collection is forced. Every failure is
    ''' swallowed.
    ''' </summary>
    Private Sub CleanDataSourceMemory()
        ' does not dispose toolbar
        Try

            If Me.DisposeDataSource AndAlso (Me.DataSource IsNot Nothing) Then
                If TypeOf Me.DataSource Is DataSet Then
                    DirectCast(Me.DataSource, DataSet).Clear()
                ElseIf TypeOf Me.DataSource Is DataTable Then
                    DirectCast(Me.DataSource, DataTable).Clear()
                End If

                If TypeOf Me.DataSource Is IDisposable Then
                    DirectCast(Me.DataSource, IDisposable).Dispose()
                End If
                GC.Collect()

            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Sums the row counts of all grids, hidden child tables included; a grid without a GridView
    ''' adds 0.
    ''' </summary>
    Public ReadOnly Property RowCount As Long
        Get
            Dim result As Long = 0
            For Each dc In Me.AllGrids
                result += If(dc.GridView?.RowCount, 0)
            Next
            Return result
        End Get
    End Property

#Region "Grid Layouts"
    ''' <summary>
    ''' Maps a grid caption to that grid's serialized layout and is Nothing when no layout is
    ''' stored. It is filled by grdReport_GridLayoutChanged and by the GridLayout setter, and read
    ''' when tables or queries are loaded.
    ''' </summary>
    Dim m_GridLayouts As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Gets or sets all stored layouts as one serialized dictionary. The getter returns Nothing
    ''' when none are stored. The setter ignores a blank value and keeps the current layouts, and
    ''' replaces them otherwise. Layouts are applied only while loading, so this must be set before
    ''' DataSource for the loaders to apply each layout to the grid with the same caption.
    ''' </summary>
    Public Property GridLayout As String
        Get
            If m_GridLayouts Is Nothing Then
                Return Nothing
            Else
                Return SerializationHelpers.DumpObject(m_GridLayouts)
            End If

        End Get
        Set(value As String)
            Try
                If String.IsNullOrWhiteSpace(value) Then
                    Exit Property
                Else
                    m_GridLayouts = SerializationHelpers.CreateObject(GetType(Dictionary(Of String, String)), value)
                End If


            Catch ex As Exception
                ' A value that does not deserialize is ignored outside a debugger, and the
                ' previous layouts stay in place.
                If Debugger.IsAttached Then Throw ex
            End Try

        End Set
    End Property

#End Region

    ''' <summary>
    ''' Raised when a grid builds its row-indicator context menu, carrying that grid, the menu and
    ''' the row handle.
    ''' </summary>
    Public Event CreateRowIndicatorContextMenuEvent(sender As DataGridControl, Menu As DXPopupMenu, rowHandle As Integer)
    ''' <summary>
    ''' Raised after any grid's layout changes, once the stored layouts have been updated; sender is
    ''' that grid.
    ''' </summary>
    Public Event GridLayoutChanged(sender As Object)


    End Class
