' Maps an output file name to the DevExpress export options object for that format, chosen by the
' name's extension. GetPrintingOptions lowers a copy of the name, tests the extensions in a fixed
' order and builds the matching options. For xlsx, xls, pdf and docx, it also fills document
' metadata from the application context. Any name that matches no tested extension falls through
' to tab-separated UTF-8 text.
Imports DevExpress.XtraPrinting
Imports System.IO
Imports DevExpress.Export

Public Class PrintingHelpers

    Public Shared Function GetPrintingOptions(fname As String) As ExportOptionsBase
        ' The name is lowered only for the extension checks; every Title below keeps the
        ' original case.
        Dim title As String = Path.GetFileNameWithoutExtension(fname)
        fname = fname.ToLower()
        ' Declared as the base type so that every branch can assign its own concrete options
        ' class.
        Dim options As ExportOptionsBase

        ' EndsWith is a plain suffix test, so "report.xlsx" reaches this branch while
        ' "report.xlsx.bak" falls through to the text default.
        If (fname.EndsWith(".xlsx")) Then
            'Excel Output
            options = New XlsxExportOptionsEx With {
                .ExportType = ExportType.DataAware, 'This exports only the datasource in the report — not the visual presentation of the report.
                .RawDataMode = True,
                .ExportMode = XlsxExportMode.SingleFile,
                .TextExportMode = TextExportMode.Value,
                .UnboundExpressionExportMode = UnboundExpressionExportMode.AsValue
            }

            ' Because options is typed as the base class, the cast is needed to reach the
            ' format-specific DocumentOptions.
            With CType(options, XlsxExportOptionsEx).DocumentOptions
                .Title = title
                .Author = GlobalProperties.AppContext.ApplicationName & " - AlreLor Software (www.alrelor.example)"
                .Application = GlobalProperties.AppContext.ApplicationNameAndVersion
            End With

        ElseIf (fname.EndsWith(".xls")) Then
            'LEGACY: Excel Output
            options = New XlsExportOptionsEx With {
                .RawDataMode = True
            }

            With CType(options, XlsExportOptionsEx).DocumentOptions
                .Title = title
                .Author = GlobalProperties.AppContext.ApplicationName & " - AlreLor Software (www.alrelor.example)"
                .Application = GlobalProperties.AppContext.ApplicationNameAndVersion
            End With

        ElseIf (fname.EndsWith(".rtf")) Then
            'RTF Output
            options = New RtfExportOptions()

        ElseIf (fname.EndsWith(".pdf")) Then
            'PDF Output
            options = New PdfExportOptions()

            With CType(options, PdfExportOptions).DocumentOptions
                .Title = title
                .Author = GlobalProperties.AppContext.ApplicationName & " - AlreLor Software (www.alrelor.example)"
                .Application = GlobalProperties.AppContext.ApplicationNameAndVersion
            End With

            ' Leaving ConvertImagesToJpeg off keeps images in their source format inside the PDF
            ' instead of recompressing them as JPEG.
            CType(options, PdfExportOptions).ConvertImagesToJpeg = False

        ElseIf (fname.EndsWith(".csv")) Then
            'CSV Output
            options = New CsvExportOptionsEx With {
                .Encoding = System.Text.Encoding.UTF8,
                .Separator = ",",
                .QuoteStringsWithSeparators = True,
                .WritePreamble = True,
                .TextExportMode = TextExportMode.Value
            }
        ElseIf (fname.ToLower.EndsWith(".docx")) Then
            'Word Output
            options = New DocxExportOptions()

            ' Word output stores the application name and version under Comments, where the
            ' spreadsheet and PDF branches use Application.
            With CType(options, DocxExportOptions).DocumentOptions
                .Title = title
                .Author = GlobalProperties.AppContext.ApplicationName & " - AlreLor Software (www.alrelor.example)"
                .Comments = GlobalProperties.AppContext.ApplicationNameAndVersion
            End With

        ElseIf (fname.EndsWith(".html")) Then
            'HTML Output
            options = New HtmlExportOptions With {
                .ExportMode = HtmlExportMode.SingleFile,
                .Title = title
            }

        ElseIf (fname.EndsWith(".mht")) Then
            'MHT Output
            options = New MhtExportOptions With {
                .ExportMode = HtmlExportMode.SingleFile,
                .Title = title
            }
        Else
            'Text Output
            options = New TextExportOptions With {
                .Encoding = System.Text.Encoding.UTF8,
                .Separator = vbTab,
                .QuoteStringsWithSeparators = True,
                .TextExportMode = TextExportMode.Value
            }
        End If

        ' Every branch assigns a newly created object, so the result is never Nothing; callers
        ' receive the base type and must cast it to change format-specific settings.
        Return options
    End Function

End Class
