Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml

Partial Public Class CreateExcelFile
    ''' <summary>
    ''' Each table in the data set becomes its own worksheet, and the document is saved and closed
    ''' when the Using block ends. The result is True whenever no exception is thrown.
    ''' </summary>
    Public Shared Function CreateExcelDocument(ds As DataSet, excelFilename As String) As Boolean
        Using outputDoc = SpreadsheetDocument.Create(excelFilename, SpreadsheetDocumentType.Workbook)
            WriteExcelFile(ds, outputDoc)
            outputDoc.Save()
        End Using

        Return True
    End Function

    Private Shared Sub WriteExcelFile(ds As DataSet, spreadsheet As SpreadsheetDocument)
        'Create the Excel Workbook
        spreadsheet.AddWorkbookPart()
        spreadsheet.WorkbookPart.Workbook = New Workbook()

        spreadsheet.WorkbookPart.Workbook.Append(New BookViews(New WorkbookView()))

        'Add the style part to the spreadsheet
        Dim wbStylesPart = spreadsheet.WorkbookPart.AddNewPart(Of WorkbookStylesPart)("rIdStyles")
        ' The StyleIndex values 1 to 7 set by the cell append functions index into the cell
        ' formats of this stylesheet, so the two must be kept in step.
        Dim workbookStylesheet As Stylesheet = GenerateStylesheet()
        wbStylesPart.Stylesheet = workbookStylesheet

        ' Sheet ids start at 1 and go up by one per table, so each sheet in the workbook gets a
        ' distinct id.
        Dim sheetId As UInteger = 1
        Dim workbookSheets As Sheets = spreadsheet.WorkbookPart.Workbook.AppendChild(Of Sheets)(New Sheets())
        'Create Each Tab/Sheet with the correct data
        For Each dt As DataTable In ds.Tables

            Dim sheetName = dt.TableName

            'Add a worksheet part to the Workbook part
            Dim newWorksheetPart = spreadsheet.WorkbookPart.AddNewPart(Of WorksheetPart)()
            ' The sheet is tied to its worksheet part through the relationship id the workbook
            ' part assigned to that part.
            Dim newSheet = New Sheet() With {.Id = spreadsheet.WorkbookPart.GetIdOfPart(newWorksheetPart), .SheetId = sheetId, .Name = sheetName}
            workbookSheets.Append(newSheet)

            ' The worksheet is streamed through the writer instead of being built up as an
            ' in-memory tree.
            Dim worksheetWriter = OpenXmlWriter.Create(newWorksheetPart, System.Text.Encoding.ASCII)
            ' Everything written up to the matching WriteEndElement becomes a child of this
            ' Worksheet element.
            worksheetWriter.WriteStartElement(New Worksheet())

            'export Data to the Excel File (Fill Cells With Data)
            WriteDataTableToExcelWorksheet(dt, worksheetWriter)

            worksheetWriter.WriteEndElement()
            ' The writer is closed before the next table adds its own worksheet part.
            worksheetWriter.Close()

            sheetId += 1UI
        Next

        ' Saved once every Sheet entry has been appended, so the workbook lists all the tables.
        spreadsheet.WorkbookPart.Workbook.Save()
    End Sub

    ''' <summary>
    ''' Writes the column widths, then the column names in row 1, then one row for each data row
    ''' starting at row 2.
    ''' </summary>
    Private Shared Sub WriteDataTableToExcelWorksheet(dt As DataTable, writer As OpenXmlWriter)
        'First Build out the Column's width
        Dim numColumnsWithIntData = dt.Columns.Count
        ' In VB the array bound is inclusive, so each array has Count + 1 slots and the last flag
        ' slot is never set.
        Dim intColumns(numColumnsWithIntData) As Boolean
        Dim doubleColumns(numColumnsWithIntData) As Boolean
        Dim dateColumns(numColumnsWithIntData) As Boolean
        Dim booleanColumns(numColumnsWithIntData) As Boolean
        Dim columnLetter(numColumnsWithIntData) As String
        ' Column letters are built for indexes 0 to Count, one more than the number of columns.
        For i As Integer = 0 To numColumnsWithIntData
            columnLetter(i) = GetExcelColumnName(i)
        Next

        For colCounter As Integer = 0 To numColumnsWithIntData - 1
            Dim columnToCheck As DataColumn = dt.Columns(colCounter)
            intColumns(colCounter) = False
            doubleColumns(colCounter) = False
            dateColumns(colCounter) = False
            booleanColumns(colCounter) = False

            ' Nullable types are unwrapped first, so a Nullable(Of Integer) column is treated the
            ' same as an Integer column.
            Select Case Type.GetTypeCode(If(columnToCheck.DataType.IsGenericType AndAlso columnToCheck.DataType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(columnToCheck.DataType), columnToCheck.DataType))
                Case TypeCode.DateTime
                    dateColumns(colCounter) = True
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64, TypeCode.SByte, TypeCode.Byte
                    intColumns(colCounter) = True
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    doubleColumns(colCounter) = True
                Case TypeCode.Boolean
                    booleanColumns(colCounter) = True
                ' Any other type, such as String or Guid, keeps all flags False and is written as
                ' text.
                Case Else
            End Select
        Next

        Dim columnsElement As New Columns()
        For i As Integer = 0 To dt.Columns.Count - 1
            ' Widths are in character units. Text columns get 40, and each recognised type narrows
            ' this to its own width.
            Dim width As Integer = 40

            If intColumns(i) Then width = 10
            If doubleColumns(i) Then width = 18
            If dateColumns(i) Then width = 25
            If booleanColumns(i) Then width = 8

            ' The index is 0-based here, and CustomColumnWidth turns it into the 1-based column
            ' number.
            Dim col As Column = CustomColumnWidth(CUInt(i), width)
            columnsElement.Append(col)
        Next

        ' The column widths must be written before SheetData, because the worksheet schema puts
        ' the column definitions ahead of the data.
        writer.WriteElement(columnsElement)

        'Second Write out the Operating data
        writer.WriteStartElement(New SheetData())
        Dim excelRow As UInteger = 1
        Dim currentRow As New Row()
        currentRow.RowIndex = excelRow
        ' The header row is always row 1.
        writer.WriteStartElement(New Row() With {.RowIndex = excelRow})

        For col As Integer = 0 To numColumnsWithIntData - 1
            Dim headerColumn As DataColumn = dt.Columns(col)
            ' For example, column 0 gives the reference "A1" and column 2 gives "C1".
            AppendHeaderTextCell(columnLetter(col) + "1", headerColumn.ColumnName, writer)
        Next

        writer.WriteEndElement()

        For Each dr As DataRow In dt.Rows
            ' Data rows start at 2. The third data row, for example, is written as row 4.
            excelRow += 1UI
            currentRow = New Row()
            currentRow.RowIndex = excelRow
            writer.WriteStartElement(New Row() With {
                .RowIndex = excelRow
            })

            'Iterate over Each Column and create the corressponding cell on the excel sheet
            For col As Integer = 0 To numColumnsWithIntData - 1
                Dim currentCellValue = dr(col)
                ' DBNull values become text cells with no value and never reach the typed
                ' conversions below.
                If currentCellValue Is Nothing OrElse IsDBNull(currentCellValue) Then
                    AppendTextCell(columnLetter(col) + excelRow.ToString(), Nothing, writer)
                ElseIf booleanColumns(col) Then
                    AppendBooleanCell(columnLetter(col) + excelRow.ToString(), currentCellValue IsNot Nothing AndAlso CBool(currentCellValue), writer)
                ElseIf dateColumns(col) Then
                    AppendDateTimeCell(columnLetter(col) + excelRow.ToString(), If(currentCellValue Is Nothing, DateTime.MinValue, CDate(currentCellValue)), writer)
                ElseIf intColumns(col) Then
                    AppendIntegerCell(columnLetter(col) + excelRow.ToString(), If(currentCellValue Is Nothing, 0, CLng(currentCellValue)), writer)
                ElseIf doubleColumns(col) Then
                    ' Single and Decimal values are converted to Double before they are written.
                    AppendDecimalCell(columnLetter(col) + excelRow.ToString(), If(currentCellValue Is Nothing, 0, CDbl(currentCellValue)), writer)
                Else
                    AppendTextCell(columnLetter(col) + excelRow.ToString(), If(currentCellValue IsNot Nothing, currentCellValue.ToString(), Nothing), writer)
                End If
            Next
            ' Closes the Row element opened for this data row.
            writer.WriteEndElement()
        Next


        ' Closes the SheetData element opened before the header row.
        writer.WriteEndElement()
    End Sub


    ''' <summary>
    ''' This alows us to change the width of each column in the data set
    ''' </summary>
    ''' <param name="columnIndex">An UNSIGNED INT(32)</param>
    ''' <param name="columnWidth">A DOUBLE(64) value</param>
    ''' <returns>A valid column object on the worksheet</returns>
    Private Shared Function CustomColumnWidth(columnIndex As UInteger, columnWidth As Double) As Column
        ' Min and Max are 1-based and equal, so the width covers exactly one column. Index 0, for
        ' example, sets column 1.
        Return New Column() With {.Min = columnIndex + 1UI, .Max = columnIndex + 1UI, .Width = columnWidth, .CustomWidth = True}
    End Function

#Region "Cell Append Functions"
    ''' <summary>
    ''' This appends a text cell to the excel worksheet.
    ''' </summary>
    ''' <param name="cellReference">The Position on the excel worksheet</param>
    ''' <param name="cellStringValue">The data that we're entering into an excel cell</param>
    ''' <param name="writer">The excel Worksheet that we're to store the data.</param>
    Public Shared Sub AppendHeaderTextCell(cellReference As String, cellStringValue As String, writer As OpenXmlWriter)

        ' The text is stored directly in the cell and is not added to a shared string table. No
        ' style is applied.
        Dim newCell As New Cell() With {
            .CellReference = cellReference,
            .DataType = CellValues.String
        }
        Dim valueElement As New CellValue() With {
            .Text = cellStringValue
        }

        '    The CellValue needs to be inserted within this Xml
        '    Tag in the actual XLSX file

        newCell.CellValue = valueElement
        '    Insert the cell itself into our writer, and we're done
        writer.WriteElement(newCell)
    End Sub

    ''' <summary>
    ''' Global text cell append
    ''' </summary>
    ''' <param name="cellReference">Postion that we're adding data</param>
    ''' <param name="cellStringValue">The text that we're adding to this cell</param>
    ''' <param name="writer">The excel worksheet that we're generating</param>
    Public Shared Sub AppendTextCell(cellReference As String, cellStringValue As String, writer As OpenXmlWriter)
        Dim newCell As New Cell() With {
            .CellReference = cellReference,
            .DataType = CellValues.String
        }
        Dim valueElement As New CellValue() With {
            .Text = cellStringValue
        }
        '    The CellValue needs to be inserted within this Xml
        '    Tag in the actual XLSX file

        newCell.CellValue = valueElement
        '    Insert the cell itself into our writer, and we're done
        writer.WriteElement(newCell)
    End Sub

    ''' <summary>
    ''' Write Boolean data to the spreadsheet.
    ''' </summary>
    ''' <param name="cellReference"></param>
    ''' <param name="cellVal"></param>
    ''' <param name="writer"></param>
    Public Shared Sub AppendBooleanCell(cellReference As String, cellVal As Boolean?, writer As OpenXmlWriter)
        Dim newCell As New Cell() With {
            .CellReference = cellReference,
            .DataType = CellValues.Boolean
        }
        Dim valueElement As New CellValue() With {
            .Text = If(cellVal.HasValue, If(cellVal.Value, "1", "0"), Nothing)
        }

        newCell.Append(valueElement)

        writer.WriteElement(newCell)
    End Sub

    ''' <summary>
    ''' Add date time to the current row, in the current writer
    ''' </summary>
    ''' <param name="cellReference">The Position on the excel worksheet</param>
    ''' <param name="cellV">The data that we're entering into an excel cell</param>
    ''' <param name="writer">The excel Worksheet that we're to store the data.</param>
    Public Shared Sub AppendDateTimeCell(cellReference As String, cellV As DateTime?, writer As OpenXmlWriter)
        Dim newCell As New Cell() With {
            .CellReference = cellReference,
            .DataType = CellValues.Number
        }

        ' A null date leaves both the value and the StyleIndex unset.
        Dim val As String = Nothing

        If cellV.HasValue Then
            Dim nonNullDate = cellV.Value

            ' This is an OLE Automation date, counting days since 30 Dec 1899 with the time as a
            ' fraction. For example, 2 Jan 1900 at noon becomes 3.5. Invariant culture keeps "."
            ' as the decimal separator.
            val = nonNullDate.ToOADate().ToString(Globalization.CultureInfo.InvariantCulture)

            'Select the Style sheet to use.
            If nonNullDate.[Day] = 1 AndAlso nonNullDate.[Month] = 1 AndAlso (nonNullDate.Year = 1900 OrElse nonNullDate.Year = 1970 OrElse nonNullDate.Year = 1) Then
                newCell.StyleIndex = If(nonNullDate.Millisecond = 0, 1UI, 2UI)
            ElseIf nonNullDate.TimeOfDay.Ticks = 0 Then
                newCell.StyleIndex = 3UI
            Else
                ' Any other value has both a date and a time, and gets style 5 when milliseconds
                ' are present.
                newCell.StyleIndex = If(nonNullDate.Millisecond = 0, 4UI, 5UI)
            End If
        End If

        Dim valueElement As New CellValue() With {
            .Text = val
        }
        newCell.CellValue = valueElement
        writer.WriteElement(newCell)
    End Sub

    ''' <summary>
    ''' Write an integer value to the Worksheet
    ''' 
    ''' NOTE: Due to file size restrictions, this represents a LONG and not an IN32. IF you need to chage this, remember that the StyleIndex parameter is independent of it's value type.
    ''' </summary>
    ''' <param name="cellReference"></param>
    ''' <param name="cellVal"></param>
    ''' <param name="writer"></param>
    Public Shared Sub AppendIntegerCell(cellReference As String, cellVal As Long?, writer As OpenXmlWriter)
        ' Every integer cell uses style 6, whatever its value.
        Dim newCell = New Cell() With {
            .CellReference = cellReference,
            .DataType = CellValues.Number,
            .StyleIndex = 6UI
        }

        Dim valueElement As New CellValue() With {
            .Text = If(cellVal.HasValue, cellVal.Value.ToString(), Nothing)
        }
        newCell.CellValue = valueElement
        writer.WriteElement(newCell)
    End Sub


    ''' <summary>
    ''' Write out a double value to the current worksheet.
    ''' </summary>
    ''' <param name="cellReference">THe location of the cell on the worksheet</param>
    ''' <param name="cellVal">A double value</param>
    ''' <param name="writer">The excel writer object</param>
    Public Shared Sub AppendDecimalCell(cellReference As String, cellVal As Double?, writer As OpenXmlWriter)
        ' Every decimal cell uses style 7, whatever its value.
        Dim newCell = New Cell() With {
            .CellReference = cellReference,
            .DataType = CellValues.Number,
            .StyleIndex = 7UI
        }

        Dim valueElement As New CellValue() With {
            .Text = If(cellVal.HasValue, cellVal.Value.ToString(Globalization.CultureInfo.InvariantCulture), Nothing)
        }
        newCell.CellValue = valueElement
        writer.WriteElement(newCell)
    End Sub
#End Region

    ''' <summary>
    ''' Converts a number to an Excel Coumn name.
    ''' Example: Index = 4 should convert to the Excel Column Name = "E"
    ''' </summary>
    ''' <param name="columnIndex">The Index of the column to convert.</param>
    ''' <returns></returns>
    Public Shared Function GetExcelColumnName(columnIndex As Integer) As String
        'Using (ASCII) a-z is has only 26 letters. So if we're going over 26 then we need a doulbe letter 
        Dim ret As String
        ' The index is 0-based, so 0 gives "A" and 25 gives "Z".
        If (columnIndex < 26) Then
            ret = Chr(65 + columnIndex)
        Else
            ' Two-letter names cover indexes 26 to 701. For example, 26 gives "AA", 51 gives "AZ",
            ' 52 gives "BA" and 701 gives "ZZ".
            Dim outerIndex As Char = Chr(65 + columnIndex \ 26 - 1)
            Dim internalIndex As Char = Chr(65 + columnIndex Mod 26)
            ret = outerIndex & internalIndex
        End If

        Return ret
    End Function

End Class
