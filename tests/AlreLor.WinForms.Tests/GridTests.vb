' Tests the grid control bound to the sample table. It covers row filtering, selected-row text,
' stepping through the filter history, saving to CSV and XLSX, and carrying a layout from one grid
' to another. It also checks the OpenXML workbook writer's sheets and number styles, and the
' column editors set by type. Each test builds its own grid and services through NewGrid, which
' does not place the grid on a form.
Imports DocumentFormat.OpenXml.Packaging
Imports DevExpress.XtraGrid.Views.Grid
Imports AlreLor.WinForms
Imports AlreLor.WinForms.XtraGridHelpers

''' <summary>
''' The data grid over a DataTable: filter, selection, exports and the saved layout; the
''' OpenXML workbook writer and the column formats.
''' </summary>
Public Class GridTests

    Private Shared Function NewGrid() As DataGridControl
        SetUpServices()
        Dim grid As New DataGridControl()
        grid.DataSource = SampleTable()
        Return grid
    End Function

    <Fact>
    Public Sub Grid_ShowsTableFiltersAndCopiesSelection()
        Using grid = NewGrid()
            Dim view As GridView = grid.ActiveView
            ' The sample table has three rows and two with Level Error; after the filter, row 1 is
            ' the second visible row, whose copied text holds Id 3 and Error.
            Assert.Equal(3, view.RowCount)
            view.ActiveFilterString = "[Level] = 'Error'"
            Assert.Equal(2, view.RowCount)
            view.ClearSelection()
            view.SelectRow(1)
            Dim text = grid.GetSelectedText(True)
            Assert.Contains("3", text)
            Assert.Contains("Error", text)
        End Using
    End Sub

    <Fact>
    Public Sub FilterHistory_StepsBackAndForthThroughFilters()
        Using grid = NewGrid()
            Dim view As GridView = grid.ActiveView
            view.ActiveFilterString = "[Level] = 'Error'"
            view.ActiveFilterString = "[Id] > 2"
            ' After two filters, FilterPrevious goes back to the Error filter (two rows) and
            ' FilterNext returns to [Id] > 2, which leaves one row.
            grid.ExecuteCommand(DataGridControl.ToolbarCommands.FilterPrevious)
            Assert.Equal("[Level] = 'Error'", view.ActiveFilterString)
            Assert.Equal(2, view.RowCount)
            grid.ExecuteCommand(DataGridControl.ToolbarCommands.FilterNext)
            Assert.Equal(1, view.RowCount)
            ' A new filter after stepping back drops the filters ahead of it.
            grid.ExecuteCommand(DataGridControl.ToolbarCommands.FilterPrevious)
            view.ActiveFilterString = "[Level] = 'Warning'"
            ' With nothing ahead in the history, FilterNext leaves the Warning filter in place.
            grid.ExecuteCommand(DataGridControl.ToolbarCommands.FilterNext)
            Assert.Equal("[Level] = 'Warning'", view.ActiveFilterString)
        End Using
    End Sub

    <Fact>
    Public Sub Grid_SavesCsvAndXlsxFiles()
        Using grid = NewGrid()
            Dim dir = NewTempFolder()
            Dim csv = Path.Combine(dir, "events.csv")
            grid.Save(csv, False)
            Dim lines = File.ReadAllLines(csv)
            Assert.Equal(4, lines.Length)
            Assert.Contains("Warning", lines(2))

            Dim xlsx = Path.Combine(dir, "events.xlsx")
            grid.Save(xlsx, False)
            Using doc = SpreadsheetDocument.Open(xlsx, False)
                Dim rows = doc.WorkbookPart.WorksheetParts.First().Worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Row)().Count()
                ' The sheet's Row elements also number four: header plus three data rows.
                Assert.Equal(4, rows)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Grid_LayoutRoundTripKeepsSortAndHiddenColumn()
        Using grid = NewGrid()
            grid.ActiveView.Columns("Size").Visible = False
            grid.ActiveView.Columns("Id").SortOrder = DevExpress.Data.ColumnSortOrder.Descending
            ' The layout is taken after hiding Size and sorting Id descending. Applying it to a
            ' fresh grid must reproduce both, so the highest Id, 3, comes first.
            Dim layout = grid.GridLayout
            Using other = NewGrid()
                other.GridLayout = layout
                Assert.False(other.ActiveView.Columns("Size").Visible)
                Assert.Equal(3, other.ActiveView.GetRowCellValue(0, "Id"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CreateExcelFile_WritesEverySheetWithTypedStyles()
        Dim ds As New DataSet()
        ds.Tables.Add(SampleTable())
        Dim second = SampleTable()
        ' Renamed because table names in a DataSet must be unique; each table becomes its own
        ' worksheet.
        second.TableName = "Second"
        ds.Tables.Add(second)
        Dim fname = Path.Combine(NewTempFolder(), "book.xlsx")
        Assert.True(CreateExcelFile.CreateExcelDocument(ds, fname))
        Using doc = SpreadsheetDocument.Open(fname, False)
            Assert.Equal(2, doc.WorkbookPart.WorksheetParts.Count())
            ' Styles 1 to 7 of the cells must exist in the stylesheet (date-time is style 4).
            Dim formats = doc.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.Elements(Of DocumentFormat.OpenXml.Spreadsheet.CellFormat)().ToList()
            ' At least eight formats, so indexes 0 to 7 exist.
            Assert.True(formats.Count >= 8)
            ' Maps each numbering format id to its code, so a cell format can be checked through
            ' its NumberFormatId.
            Dim numFormats = doc.WorkbookPart.WorkbookStylesPart.Stylesheet.NumberingFormats.Elements(Of DocumentFormat.OpenXml.Spreadsheet.NumberingFormat)().ToDictionary(Function(n) n.NumberFormatId.Value, Function(n) n.FormatCode.Value)
            Assert.Equal("dd/mm/yyyy hh:mm:ss", numFormats(formats(4).NumberFormatId.Value))
            Assert.Equal("#,##0", numFormats(formats(6).NumberFormatId.Value))
        End Using
    End Sub

    <Fact>
    Public Sub FormatColumns_SetsEditorsAndFormatsByType()
        Using grid = NewGrid()
            Dim view = grid.ActiveView
            HelperFunctions.FormatColumns(view, False)
            Assert.Equal("textIntegerEdit", view.Columns("Id").ColumnEditName)
            Assert.Equal("#,##0", view.Columns("Id").DisplayFormat.FormatString)
            Assert.Equal("textDecimalEdit", view.Columns("Size").ColumnEditName)
            ' The multi-line text editor is registered in the grid's repository under this name as
            ' well.
            Assert.IsType(Of Misc.RepositoryItemMultiLineButtonEdit)(view.GridControl.RepositoryItems("textMultilineEdit"))
        End Using
    End Sub

End Class
