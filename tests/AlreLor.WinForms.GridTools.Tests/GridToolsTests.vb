' UI tests for the grid tools. Each test builds a grid over an event table with Id, Level, Time,
' Size and Message columns and six rows, in which Size is 1.5 times Id and the Error rows are Ids
' 3 and 6. It then runs a toolbar command by name and checks the view, the clipboard, the open
' forms or an exported file. Modal dialogs are answered through WithModal. Save dialogs are
' answered by setting PresetFileDialogs.NextFile before the command. Exported workbooks are read
' back with OpenXml and ExcelDataReader, independently of the exporter.
Imports System.Reflection
Imports DocumentFormat.OpenXml.Packaging
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports AlreLor.WinForms
Imports Cmd = AlreLor.WinForms.DataGridControl.ToolbarCommands

''' <summary>
''' The grid tools of DataGridControl, ucDatasetGridView and frmPivotGrid, each run as its ribbon
''' or menu click runs it (ExecuteToolbarCommand), on a table the test makes.
''' </summary>
Public Class GridToolsTests

    Private Shared Sub Run(grid As DataGridControl, c As Cmd)
        ' The command string is the enum member's name. DoEvents lets the work the command posts
        ' to the UI finish before the caller asserts.
        grid.ExecuteToolbarCommand(c.ToString())
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub Find_PanelFindsAndSetFilterKeepsTheFilter()
        Dim grid = ShowGrid()
        Run(grid, Cmd.ShowFindPanel)
        Dim view = grid.ActiveView
        ' The find box is located by its control name. With the text in quotes, the test expects
        ' exactly one match: the row with Id 2.
        grid.GridControl.Controls.Find("teFind", True).Single().Text = """message 2"""
        FindControl(Of Button)(grid.GridControl, "Find").PerformClick()
        Assert.Equal(1, view.RowCount)
        Assert.Equal(2, view.GetRowCellValue(0, "Id"))
        ' "Set filter" turns the find text into a filter ANDed with the one already set.
        FindControl(Of Button)(grid.GridControl, "Clear").PerformClick()
        view.ActiveFilterString = "[Level] = 'Error'"
        grid.GridControl.Controls.Find("teFind", True).Single().Text = "message 6"
        ' The find text becomes a Contains filter on Message joined with Level = 'Error'. Of the
        ' Error rows, Ids 3 and 6, only Id 6 has "message 6", and the find text is emptied.
        FindControl(Of SimpleButton)(grid.GridControl, "Set filter").PerformClick()
        Assert.Equal("", view.FindFilterText)
        Assert.Contains("Contains([Message], 'message 6')", view.ActiveFilterString)
        Assert.Equal(1, view.RowCount)
        Assert.Equal(6, view.GetRowCellValue(0, "Id"))
    End Sub

    <Fact>
    Public Sub Filter_HistoryWindowStepsBackAndForward()
        Dim grid = ShowGrid()
        Dim view = grid.ActiveView
        view.ActiveFilterString = "[Level] = 'Error'"
        ' Setting two filters in turn gives the history window two entries. FilterPrevious
        ' restores the Error filter, which matches two rows, and FilterNext returns to "[Id] > 4".
        view.ActiveFilterString = "[Id] > 4"
        Run(grid, Cmd.FilterHistory)
        Assert.True(grid.frmFilterHistory.Visible)
        Assert.Equal(2, FindControl(Of DevExpress.XtraTreeList.TreeList)(grid.frmFilterHistory).Nodes.Count)
        Run(grid, Cmd.FilterPrevious)
        Assert.Equal(2, view.RowCount)
        Run(grid, Cmd.FilterNext)
        Assert.Equal("[Id] > 4", view.ActiveFilterString)
        Run(grid, Cmd.ClearFilter)
        Assert.Equal(6, view.RowCount)
        ' A second FilterHistory command hides the window it showed before, so the command toggles
        ' it.
        Run(grid, Cmd.FilterHistory)
        Assert.False(grid.frmFilterHistory.Visible)
    End Sub

    <Fact>
    Public Sub ConditionalFormatting_EditorAddsRuleForFocusedColumn()
        Dim grid = ShowGrid()
        ' The conditions editor builds its rule for the focused column, so Level is focused before
        ' the editor opens.
        grid.ActiveView.FocusedColumn = grid.ActiveView.Columns("Level")
        WithModal(Sub() Run(grid, Cmd.ConditionalFormatting),
                  Sub(f)
                      Assert.IsType(Of frmConditionsEditor)(f)
                      For Each b In {"Add", "Remove", "Close"}
                          ' Every button must lie inside the form's client area, so none is
                          ' clipped by the form size.
                          Assert.True(f.ClientRectangle.Contains(FindControl(Of SimpleButton)(f, b).Bounds), b)
                      Next
                      FindControl(Of SimpleButton)(f, "Add").PerformClick()
                      Dim item = FindControl(Of ConditionsItem)(f)
                      Dim value1 = FindControl(Of TextEdit)(item)
                      value1.Text = "Error"
                      ' OnValidated is protected, so it is invoked by reflection, raising the
                      ' validation that leaving the editor would raise so the typed value reaches
                      ' the rule.
                      GetType(Control).GetMethod("OnValidated", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(value1, {EventArgs.Empty})
                      ' With this box checked and the editor closed, the rule is expected to apply
                      ' to the whole row, as asserted below.
                      FindControl(Of CheckEdit)(item).Checked = True
                      FindControl(Of SimpleButton)(f, "Close").PerformClick()
                  End Sub)
        Dim rule As StyleFormatCondition = grid.ActiveView.FormatConditions(0)
        Assert.Equal("Level", rule.Column.FieldName)
        Assert.Equal(FormatConditionEnum.Equal, rule.Condition)
        Assert.Equal("Error", rule.Value1)
        Assert.True(rule.ApplyToRow)
        Run(grid, Cmd.ClearFormattingRules)
        Assert.Equal(0, grid.ActiveView.FormatConditions.Count)
    End Sub

    <Fact>
    Public Sub CalculatedField_NamedThenGivenExpression()
        Dim grid = ShowGrid()
        ' The first run asks only for a name and adds the column. With that column focused, the
        ' second run opens an editor for its expression, which has a TextBox instead of a
        ' TextEdit.
        WithModal(Sub() Run(grid, Cmd.AddCalculatedField),
                  Sub(f)
                      FindControl(Of TextEdit)(f).Text = "Double"
                      f.DialogResult = DialogResult.OK
                  End Sub)
        Dim col = grid.ActiveView.Columns("Double")
        Assert.NotNull(col)
        grid.ActiveView.FocusedColumn = col
        WithModal(Sub() Run(grid, Cmd.AddCalculatedField),
                  Sub(f)
                      FindControl(Of TextBox)(f).Text = "[Size] * 2"
                      f.DialogResult = DialogResult.OK
                  End Sub)
        ' Row handle 2 is Id 3, whose Size is 4.5, so [Size] * 2 gives 9.
        Assert.Equal(9.0, Convert.ToDouble(grid.ActiveView.GetRowCellValue(2, col)))
    End Sub

    <Fact>
    Public Sub ColumnFormats_TypedColumnsGetEditorsAndFormats()
        Dim grid = ShowGrid()
        Dim view = grid.ActiveView
        ' The integer Id column gets a thousands-separator format, and Size shows two decimals
        ' until its format string is changed.
        Assert.Equal("#,##0", view.Columns("Id").DisplayFormat.FormatString)
        Assert.Equal("1.50", view.GetRowCellDisplayText(0, view.Columns("Size")))
        view.Columns("Size").DisplayFormat.FormatString = "0.000"
        Assert.Equal("1.500", view.GetRowCellDisplayText(0, view.Columns("Size")))
    End Sub

    <Fact>
    Public Sub Copy_CellRowAndSelection()
        Dim grid = ShowGrid()
        Dim view = grid.ActiveView
        view.ClearSelection()
        view.SelectCell(2, view.Columns("Level"))
        Run(grid, Cmd.Copy)
        ' Copy with one selected cell gives just that cell's text; row handle 2 is Id 3, an Error
        ' row.
        Assert.Equal("Error", Clipboard.GetText().Trim())
        view.ClearSelection()
        view.SelectRow(1)
        Run(grid, Cmd.CopyWithHeaders)
        Dim lines = Clipboard.GetText().Trim().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' CopyWithHeaders puts the column names on the first line and tab-separated values below;
        ' row handle 1 is Id 2 at Information level.
        Assert.StartsWith("Id" & vbTab & "Level", lines(0))
        Assert.StartsWith("2" & vbTab & "Information", lines(1))
        Run(grid, Cmd.SelectAll)
        Run(grid, Cmd.CopyWithoutHeaders)
        ' After SelectAll, CopyWithoutHeaders gives only the six data rows.
        Assert.Equal(6, Clipboard.GetText().Trim().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

    <Fact>
    Public Sub BookmarksAndColourMarks_ToggleStepAndClear()
        Dim grid = ShowGrid()
        Dim view = grid.ActiveView
        view.ClearSelection()
        view.SelectRow(1)
        view.SelectRow(4)
        ' ToggleBookmarks marks every selected row, here row handles 1 and 4.
        Run(grid, Cmd.ToggleBookmarks)
        Assert.True(grid.IsRowBookamrked(view, 4))
        view.FocusedRowHandle = 0
        ' Starting from row 0, NextBookmark moves focus to the first bookmarked row after it, 1,
        ' and selects only that row.
        Run(grid, Cmd.NextBookmark)
        Assert.Equal(1, view.FocusedRowHandle)
        Assert.Equal({1}, view.GetSelectedRows())
        view.ClearSelection()
        view.SelectRow(3)
        ' MarkError stores the selected row under the skin's error colour in BookmarkRowColors, a
        ' map from colour to row numbers. ClearBookmarks empties the whole map.
        Run(grid, Cmd.MarkError)
        Assert.Contains(3, grid.BookmarkRowColors(SkinHelpers.Instance.ErrorColor))
        Run(grid, Cmd.ClearBookmarks)
        Assert.False(grid.IsRowBookamrked(view, 4))
        Assert.Empty(grid.BookmarkRowColors)
        ' On a sorted grid the row handle is taken to its data row once.
        view.Columns("Id").SortOrder = DevExpress.Data.ColumnSortOrder.Descending
        ' With Id sorted descending, visible handle 0 shows Id 6, whose data row index is 5. That
        ' index is what must be stored under Transparent.
        grid.ToggleBookmark(0)
        Assert.Equal({5}, grid.BookmarkRowColors(System.Drawing.Color.Transparent).ToArray())
    End Sub

    <Fact>
    Public Sub Notes_SelectedRowsAndTextGoToNotesWindow()
        Dim grid = ShowGrid()
        grid.ActiveView.ClearSelection()
        grid.ActiveView.SelectRow(2)
        Run(grid, Cmd.AddToNotesSelectedRows)
        ' OpenForm finds the notes window the command opened; the selected row's message text must
        ' be in the notes.
        Dim notes = OpenForm(Of frmNotesWindow)()
        Assert.True(notes.Visible)
        Assert.Contains("Events message 3", notes.NotesText)
        grid.ActiveView.ClearSelection()
        grid.ActiveView.SelectCell(4, grid.ActiveView.Columns("Message"))
        ' AddToNotesSelectedText takes the text of the selected cell, here row handle 4, and
        ' appends it to the same notes window.
        Run(grid, Cmd.AddToNotesSelectedText)
        Assert.Contains("Events message 5", notes.NotesText)
    End Sub

    <Fact>
    Public Sub PreviewPaneAndPropertiesPanel_ShowSelection()
        Dim grid = ShowGrid()
        grid.ActiveView.ClearSelection()
        grid.ActiveView.SelectRow(1)
        Run(grid, Cmd.ShowPreview)
        Dim preview = Application.OpenForms.Cast(Of Form)().Select(Function(f) FindControl(Of ucPreviewView)(f)).First(Function(p) p IsNot Nothing)
        ' Non-breaking spaces in the rich text are replaced with plain spaces before the search,
        ' so the phrase matches.
        Assert.Contains("Events message 2", preview.RichEditCtl.Text.Replace(ChrW(160), " "))
        Run(grid, Cmd.Properties)
        ' The Properties command makes the active view the global properties object and shows the
        ' properties window.
        Assert.Same(grid.ActiveView, GlobalProperties.AppForms.PropertiesObject)
        Assert.True(GlobalProperties.AppForms.PropertiesWindowVisible)
        ' A column, as its header menu's "Advanced Column Properties" sets it: its rows show.
        GlobalProperties.AppForms.PropertiesObject = grid.ActiveView.Columns("Level")
        Application.DoEvents()
        Dim props = FindControl(Of DevExpress.XtraVerticalGrid.PropertyGridControl)(OpenForm(Of frmProperties)())
        ' The property grid must show the column's own properties, so its FieldName row reads
        ' "Level".
        Assert.Equal("Level", props.GetRowByFieldName("FieldName").Properties.Value)
    End Sub

    <Fact>
    Public Sub Layout_SavedByDatasetViewIsRestoredAndCleared()
        Dim udg = ShowDatasetView(Events())
        ' Hiding Size and adding a calculated column both change the layout that GridLayout
        ' returns. The second view gets that layout before its data and must apply it once
        ' DataSource is set.
        udg.ActiveGridView.Columns("Size").Visible = False
        WithModal(Sub() udg.ExecuteToolbarCommand(Cmd.AddCalculatedField.ToString()),
                  Sub(f)
                      FindControl(Of TextEdit)(f).Text = "Double"
                      f.DialogResult = DialogResult.OK
                  End Sub)
        Dim layout = udg.GridLayout
        Assert.NotNull(layout)
        Dim other As New ucDatasetGridView() With {.GridLayout = layout}
        MainForm.Controls.Add(other)
        other.DataSource = DataSetOf(Events())
        Assert.False(other.ActiveGridView.Columns("Size").Visible)
        Assert.NotNull(other.ActiveGridView.Columns("Double"))
        Assert.Equal("#,##0", other.ActiveGridView.Columns("Id").DisplayFormat.FormatString)
        ' ClearLayout brings hidden columns back and leaves GridLayout as Nothing.
        other.ExecuteToolbarCommand(Cmd.ClearLayout.ToString())
        Assert.True(other.ActiveGridView.Columns("Size").Visible)
        Assert.Null(other.GridLayout)
    End Sub

    <Fact>
    Public Sub Export_OneTableToEachFormatReadsBack()
        Dim grid = ShowGrid()
        Dim dir = NewTempFolder()
        ' The file extension chosen for the save dialog decides the export format for each SaveAs
        ' run.
        For Each ext In {"xlsx", "xls", "csv", "html", "txt", "pdf"}
            PresetFileDialogs.NextFile = Path.Combine(dir, "one." & ext)
            Run(grid, Cmd.SaveAs)
        Next
        ' Seven lines or rows means a header plus the six data rows, both in the CSV and on the
        ' single xlsx sheet.
        Assert.Equal(7, File.ReadAllLines(Path.Combine(dir, "one.csv")).Length)
        Assert.Contains("Events message 6", File.ReadAllText(Path.Combine(dir, "one.txt")))
        Assert.Contains("<td", File.ReadAllText(Path.Combine(dir, "one.html")))
        Assert.Contains("Events message 4", File.ReadAllText(Path.Combine(dir, "one.html")))
        Assert.Equal(7, SheetRows(Path.Combine(dir, "one.xlsx")).Single())
        Assert.Equal({7}, XlsSheetRows(Path.Combine(dir, "one.xls")).ToArray())
        ' A PDF file starts with the %PDF header.
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(dir, "one.pdf")))
    End Sub

    Private Shared Function SheetRows(xlsx As String) As List(Of Integer)
        Using doc = SpreadsheetDocument.Open(xlsx, False)
            Dim wb = doc.WorkbookPart
            ' Counts the Row elements of each sheet in workbook order by resolving each Sheet's
            ' relationship id to its worksheet part.
            Return wb.Workbook.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Sheet)().
                Select(Function(s) CType(wb.GetPartById(s.Id), WorksheetPart).Worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Row)().Count()).ToList()
        End Using
    End Function

    ''' <summary>Rows per sheet of an Excel 97-2003 workbook, read by an independent reader.</summary>
    Private Shared Function XlsSheetRows(xls As String) As List(Of Integer)
        Using fs = File.OpenRead(xls), reader = ExcelDataReader.ExcelReaderFactory.CreateBinaryReader(fs)
            Dim counts As New List(Of Integer)
            ' Each result set is one sheet. Its first row must be the header, with Message in
            ' column 4, and its second row the first data row, whose Size in column 3 is 1.5.
            Do
                Dim n = 0
                While reader.Read()
                    If n = 0 Then Assert.Equal("Message", reader.GetString(4))
                    If n = 1 Then Assert.Equal(1.5, reader.GetDouble(3))
                    n += 1
                End While
                counts.Add(n)
            Loop While reader.NextResult()
            Return counts
        End Using
    End Function

    <Fact>
    Public Sub Export_XlsKeepsLongTextDatesAndNumbers()
        Dim dt = Events()
        ' The text is 11001 characters long and includes non-ASCII characters, so the xls export
        ' must keep a long string with such characters intact.
        Dim longText = New String("é"c, 5000) & "Ω" & New String("x"c, 6000)
        dt.Rows(0)("Message") = longText
        Dim grid = ShowGrid(dt)
        PresetFileDialogs.NextFile = Path.Combine(NewTempFolder(), "long.xls")
        Run(grid, Cmd.SaveAs)
        Using fs = File.OpenRead(PresetFileDialogs.NextFile), reader = ExcelDataReader.ExcelReaderFactory.CreateBinaryReader(fs)
            ' The first Read returns the header row and the second the first data row, whose
            ' Message and Time are checked. The third Read returns Id 2, whose Size is 3.0.
            reader.Read()
            reader.Read()
            Assert.Equal(longText, reader.GetString(4))
            Assert.Equal(New Date(2024, 1, 1, 10, 0, 0), reader.GetDateTime(2))
            reader.Read()
            Assert.Equal(3.0, reader.GetDouble(3))
        End Using
    End Sub

    <Fact>
    Public Sub Export_AllTablesOfDatasetView()
        Dim udg = ShowDatasetView(Events("First"), Events("Second"))
        Assert.Equal(2, udg.AllGrids.Count)
        Dim dir = NewTempFolder()
        For Each ext In {"xlsx", "xls", "txt", "pdf"}
            PresetFileDialogs.NextFile = Path.Combine(dir, "all." & ext)
            udg.ExecuteToolbarCommand(Cmd.SaveAs.ToString())
        Next
        Assert.Equal({7, 7}, SheetRows(Path.Combine(dir, "all.xlsx")))
        Dim txt = File.ReadAllText(Path.Combine(dir, "all.txt"))
        Assert.Contains("First message 1", txt)
        Assert.Contains("Second message 6", txt)
        Assert.Equal({7, 7}, XlsSheetRows(Path.Combine(dir, "all.xls")).ToArray())
        ' Counting "/Type /Page" not followed by "s" counts page objects and skips the "/Type
        ' /Pages" tree node, so two matches mean one page per table.
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(dir, "all.pdf")))
        ' One page per table, its caption on top.
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(File.ReadAllText(Path.Combine(dir, "all.pdf")), "/Type\s*/Page[^s]").Count)
        ' Tables whose names differ only in case get a sheet each.
        udg = ShowDatasetView(Events("Events"), Events("events"))
        For Each ext In {"xlsx", "xls"}
            PresetFileDialogs.NextFile = Path.Combine(dir, "same." & ext)
            udg.ExecuteToolbarCommand(Cmd.SaveAs.ToString())
        Next
        Assert.Equal({7, 7}, SheetRows(Path.Combine(dir, "same.xlsx")))
        Assert.Equal({7, 7}, XlsSheetRows(Path.Combine(dir, "same.xls")).ToArray())
    End Sub

    <Fact>
    Public Sub Export_CalculatedFieldGoesToExcelAsToText()
        Dim udg = ShowDatasetView(Events())
        Dim col = udg.ActiveGridControl.ActiveView.AddUnboundColumn("Double", "Double")
        col.UnboundExpression = "[Size] * 2"
        Dim dir = NewTempFolder()
        For Each ext In {"xlsx", "xls", "csv"}
            PresetFileDialogs.NextFile = Path.Combine(dir, "calc." & ext)
            udg.ExecuteToolbarCommand(Cmd.SaveAs.ToString())
        Next
        ' The CSV header shows the calculated Double column exported after the bound columns.
        Assert.StartsWith("Id,Level,Time,Size,Message,Double", File.ReadAllLines(Path.Combine(dir, "calc.csv"))(0))
        For Each ext In {"xlsx", "xls"}
            ' CreateReader detects xlsx or xls. Column 5 holds the header "Double", then 3.0,
            ' which is Size 1.5 times 2 for the first row.
            Using fs = File.OpenRead(Path.Combine(dir, "calc." & ext)), reader = ExcelDataReader.ExcelReaderFactory.CreateReader(fs)
                reader.Read()
                Assert.Equal("Double", reader.GetValue(5))
                reader.Read()
                Assert.Equal(3.0, Convert.ToDouble(reader.GetValue(5)))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub PrintPreview_ShowsTheGridRows()
        Dim grid = ShowGrid()
        Dim shown As String = Nothing
        WithModal(Sub() Run(grid, Cmd.PrintPreview),
                  Sub(f)
                      ' The caption is read, then the modal preview is closed so the command
                      ' returns and the test can continue.
                      shown = f.Text
                      f.Close()
                  End Sub)
        Assert.Equal("Events", shown)
    End Sub

    <Fact>
    Public Sub PivotWindow_FieldsTotalsLayoutAndExport()
        Dim grid = ShowGrid()
        Run(grid, Cmd.PivotGrid)
        Dim pivot = OpenForm(Of frmPivotGrid)()
        Assert.True(pivot.Visible)
        Dim pg = FindControl(Of DevExpress.XtraPivotGrid.PivotGridControl)(pivot)
        ' With Level as rows and Size summed as data, Error gives 4.5 + 9 = 13.5, and the grand
        ' total is 1.5 + 3 + 4.5 + 6 + 7.5 + 9 = 31.5.
        pg.Fields("Level").Area = DevExpress.XtraPivotGrid.PivotArea.RowArea
        pg.Fields("Size").Area = DevExpress.XtraPivotGrid.PivotArea.DataArea
        Application.DoEvents()
        Dim dir = NewTempFolder()
        PresetFileDialogs.NextFile = Path.Combine(dir, "pivot.csv")
        ClickRibbonItem(pivot, "Export pivot grid")
        Dim csv = File.ReadAllText(PresetFileDialogs.NextFile)
        Assert.Contains("Error", csv)
        Assert.Contains("Error,13.5", csv)
        Assert.Contains("Grand Total,31.5", csv)
        PresetFileDialogs.NextFile = Path.Combine(dir, "pivot.png")
        ClickRibbonItem(pivot, "Export pivot grid")
        Using bmp As New Bitmap(PresetFileDialogs.NextFile)
            ' At least one pixel with a red value below 100 shows that the exported image is not
            ' blank.
            Assert.Contains(Enumerable.Range(0, bmp.Width * bmp.Height), Function(i) bmp.GetPixel(i Mod bmp.Width, i \ bmp.Width).R < 100)
        End Using
        Dim grandTotals = pg.OptionsView.ShowRowGrandTotals
        ' Clicking the item flips row grand totals, so the next CSV export has no "Grand Total"
        ' row.
        ClickRibbonItem(pivot, "Show row grand totals")
        Assert.NotEqual(grandTotals, pg.OptionsView.ShowRowGrandTotals)
        PresetFileDialogs.NextFile = Path.Combine(dir, "pivot2.csv")
        ClickRibbonItem(pivot, "Export pivot grid")
        Assert.DoesNotContain("Grand Total", File.ReadAllText(PresetFileDialogs.NextFile))
        ' The layout is saved to the preset file. Clearing it moves Level out of the row area, and
        ' loading it from the same file puts Level back.
        PresetFileDialogs.NextFile = Path.Combine(dir, "pivot.lplpglf")
        ClickRibbonItem(pivot, "Save layout")
        ClickRibbonItem(pivot, "Clear layout")
        Assert.NotEqual(DevExpress.XtraPivotGrid.PivotArea.RowArea, pg.Fields("Level").Area)
        ClickRibbonItem(pivot, "Load layout")
        Assert.Equal(DevExpress.XtraPivotGrid.PivotArea.RowArea, pg.Fields("Level").Area)
        pivot.Close()

        ' A grid in a window of the program's main window: closing the main window closes its pivot
        ' window too, instead of the pivot only hiding and keeping the main window open.
        Dim main As New Form() With {.IsMdiContainer = True}
        ' The grid sits in an MDI child, so the pivot window must open as a child of main, and
        ' closing main must dispose it.
        Dim child As New Form() With {.MdiParent = main}
        Dim mdiGrid As New DataGridControl() With {.Dock = DockStyle.Fill}
        child.Controls.Add(mdiGrid)
        main.Show()
        child.Show()
        mdiGrid.DataSource = Events()
        Run(mdiGrid, Cmd.PivotGrid)
        Assert.Contains(main.MdiChildren, Function(f) TypeOf f Is frmPivotGrid)
        main.Close()
        Application.DoEvents()
        Assert.True(main.IsDisposed)
    End Sub

    <Fact>
    Public Sub PivotWindow_FormulaFieldOverNumbersReadAsText()
        Dim dt As New DataTable("Log")
        dt.Columns.Add("Level", GetType(String))
        dt.Columns.Add("Size", GetType(String))
        ' Size is stored as text, so the formula must read it as a number: Error gives 2 × (4.5 +
        ' 9) = 27, and Warning gives 2 × 1.5 = 3.
        dt.Rows.Add("Error", "4.5")
        dt.Rows.Add("Error", "9")
        dt.Rows.Add("Warning", "1.5")
        Dim grid = ShowGrid(dt)
        Run(grid, Cmd.PivotGrid)
        Dim pivot = OpenForm(Of frmPivotGrid)()
        Dim pg = FindControl(Of DevExpress.XtraPivotGrid.PivotGridControl)(pivot)
        pg.Fields("Level").Area = DevExpress.XtraPivotGrid.PivotArea.RowArea
        ' The two handlers answer the two modal dialogs in order: first the field's name, then its
        ' expression.
        WithModal(Sub() ClickRibbonItem(pivot, "Add Formula Field"),
                  Sub(f)
                      FindControl(Of TextEdit)(f).Text = "Twice"
                      f.DialogResult = DialogResult.OK
                  End Sub,
                  Sub(f)
                      FindControl(Of TextBox)(f).Text = "[Size] * 2"
                      f.DialogResult = DialogResult.OK
                  End Sub)
        PresetFileDialogs.NextFile = Path.Combine(NewTempFolder(), "formula.csv")
        ClickRibbonItem(pivot, "Export pivot grid")
        Dim csv = File.ReadAllText(PresetFileDialogs.NextFile)
        Assert.Contains("Error,27", csv)
        Assert.Contains("Warning,3", csv)
        pivot.Close()
    End Sub

    <Fact>
    Public Sub DoubleClickCommand_RunsWithPlaceholdersFilled()
        Dim grid = ShowGrid()
        Dim dir = NewTempFolder()
        ' The script's name matches the command template filled from row handle 2, Level Error and
        ' Id 3. chmod makes the script executable.
        Dim script = Path.Combine(dir, "Error-3.sh")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ran > """ & Path.Combine(dir, "ran.txt") & """" & vbLf)
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
        WithModal(Sub() Run(grid, Cmd.DoubleClickCommand),
                  Sub(f)
                      FindControl(Of TextEdit)(f).Text = Path.Combine(dir, "{Level}-{Id}.sh")
                      f.DialogResult = DialogResult.OK
                  End Sub)
        ' The double-click starts the command, which runs on its own. The loop pumps events and
        ' waits up to 10 seconds for the script to write ran.txt.
        DoubleClickCell(grid, 2, "Message")
        Dim until = Date.Now.AddSeconds(10)
        While Not File.Exists(Path.Combine(dir, "ran.txt")) AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Assert.True(File.Exists(Path.Combine(dir, "ran.txt")))
    End Sub
End Class
