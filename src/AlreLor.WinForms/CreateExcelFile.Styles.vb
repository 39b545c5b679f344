' Builds the workbook stylesheet whose cell formats give cells their number formats. It has one
' font, two fills, one empty border and one base style format, a default cell format at index 0,
' and then one cell format for each custom number format, in list order.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml

Partial Public Class CreateExcelFile
    ''' <summary>
    ''' Cell formats 1 to 7 are the ones the cell append functions set as StyleIndex: time, time
    ''' with milliseconds, date, date and time, date and time with milliseconds, integer, decimal.
    ''' </summary>
    Private Shared Function GenerateStylesheet() As Stylesheet
        Dim ss As New Stylesheet()

        Dim fts As New Fonts(New Font(New FontSize() With {.Val = 11}, New FontName() With {.Val = "Calibri"}))
        ' Each Count attribute is set from the actual number of children, so it always matches.
        fts.Count = CUInt(fts.ChildElements.Count)

        ' Fill 0 is None and fill 1 is Gray125, the two fills the format reserves at the start of
        ' the list.
        Dim fills As New Fills(New Fill(New PatternFill() With {.PatternType = PatternValues.None}),
                               New Fill(New PatternFill() With {.PatternType = PatternValues.Gray125}))
        fills.Count = CUInt(fills.ChildElements.Count)

        Dim borders As New Borders(New Border(New LeftBorder(), New RightBorder(), New TopBorder(), New BottomBorder(), New DiagonalBorder()))
        borders.Count = CUInt(borders.ChildElements.Count)

        Dim csfs As New CellStyleFormats(New CellFormat() With {.NumberFormatId = 0UI, .FontId = 0UI, .FillId = 0UI, .BorderId = 0UI})
        csfs.Count = CUInt(csfs.ChildElements.Count)

        Dim nfs As New NumberingFormats()
        ' Index 0 is the default cell format, so the loop's formats land at indexes 1 to 9.
        Dim cfs As New CellFormats(New CellFormat() With {.NumberFormatId = 0UI, .FontId = 0UI, .FillId = 0UI, .BorderId = 0UI, .FormatId = 0UI})
        ' Custom number format ids start at 164, above the built-in range. For example, "hh:mm:ss"
        ' gets id 164 and cell format 1, "#,##0.00#####" gets id 170 and cell format 7, and "@"
        ' gets id 172 and cell format 9.
        Dim iExcelIndex As UInteger = 164
        For Each formatCode In {"hh:mm:ss", "hh:mm:ss.000", "dd/mm/yyyy", "dd/mm/yyyy hh:mm:ss", "dd/mm/yyyy hh:mm:ss.000", "#,##0", "#,##0.00#####", "#,##0.0000", "@"}
            nfs.Append(New NumberingFormat() With {.NumberFormatId = iExcelIndex, .FormatCode = formatCode})
            cfs.Append(New CellFormat() With {.NumberFormatId = iExcelIndex, .FontId = 0UI, .FillId = 0UI, .BorderId = 0UI, .FormatId = 0UI, .ApplyNumberFormat = True})
            iExcelIndex += 1UI
        Next
        nfs.Count = CUInt(nfs.ChildElements.Count)
        cfs.Count = CUInt(cfs.ChildElements.Count)

        ' Children are appended in the order the stylesheet schema requires: number formats,
        ' fonts, fills, borders, style formats, cell formats, cell styles, differential formats,
        ' table styles.
        ss.Append(nfs)
        ss.Append(fts)
        ss.Append(fills)
        ss.Append(borders)
        ss.Append(csfs)
        ss.Append(cfs)

        Dim css As New CellStyles(New CellStyle() With {.Name = "Normal", .FormatId = 0UI, .BuiltinId = 0UI})
        css.Count = CUInt(css.ChildElements.Count)
        ss.Append(css)
        ss.Append(New DifferentialFormats() With {.Count = 0UI})
        ss.Append(New TableStyles() With {.Count = 0UI, .DefaultTableStyle = "TableStyleMedium9", .DefaultPivotStyle = "PivotStyleLight16"})
        Return ss
    End Function
End Class
