' Builds an HTML fragment that describes one grid row. A table is opened, each column becomes a
' table row with a bold caption and a value, and the table is closed. Each value is tried first as
' XML and then as JSON for pretty printing. Only values that are neither are checked for being a
' file path or URL and turned into links.
Imports AlreLor.Utilities
Imports AlreLor.TextUtils
Imports System.Text
Imports AlreLor.Widgets
Imports DevExpress.XtraGrid.Views.Grid

Public Class PreviewWindowHelpers

    Private Sub New()
    End Sub


    Shared Sub AppendTableHeader(sb As StringBuilder)
        sb.AppendLine($"<table style='width: 100%; border-bottom: solid 1px gray;border-left: dashed 1px gray;'>")
    End Sub


    ''' <summary>
    ''' Each cell holds a bold caption div and a value div. skipPathMismatchEval stays True only
    ''' when both pretty-printers throw, so formatted XML or JSON text is never offered as a path or
    ''' link.
    ''' </summary>
    Shared Sub AppendPreviewRow(sb As StringBuilder, fieldName As String, fieldValue As String)

        sb.Append("<tr><td>")

        sb.Append($"<div><b>{StringHelpers.StringToHtml(fieldName)}:</b></div>")

        Dim secondaryText As String = Nothing
        Dim skipPathMismatchEval As Boolean = True
        Try
            fieldValue = XmlHelpers.PrettyPrintXML(fieldValue)
            skipPathMismatchEval = False
        Catch
            Try
                fieldValue = JsonHelpers.PrettyPrintJSON(fieldValue)
                skipPathMismatchEval = False
            Catch
                'do nothing
            End Try
        End Try

        ' The displayed text is HTML-escaped, while link targets use WebUtility.HtmlEncode of the
        ' raw value. A path link uses the pathmenu: scheme instead of a browser URL.
        secondaryText = StringHelpers.StringToHtml(fieldValue)
        Dim windowTextColor As Color = SkinHelpers.Instance.WindowTextColor

        sb.Append("<div>")
        If skipPathMismatchEval AndAlso StringValidators.IsValidPath(fieldValue, True) Then
            sb.Append($"<a href='pathmenu:{System.Net.WebUtility.HtmlEncode(fieldValue)}' title='Click to open Windows Explorer context menu for more commands on the file'>{secondaryText}</a>")
        ElseIf skipPathMismatchEval AndAlso StringValidators.IsValidUrl(fieldValue) Then
            sb.Append($"<a href='{System.Net.WebUtility.HtmlEncode(fieldValue)}' title='Click to open in the default browser'>{secondaryText}</a>")
        Else
            sb.Append(secondaryText)
        End If
        sb.Append("</div>")

        sb.Append("</td></tr>")

    End Sub


    ''' <summary>
    ''' Columns are visited in the view's column-collection order. The caption labels each row
    ''' unless it is blank, in which case the field name is used. The previewed value is the cell's
    ''' display text, not its raw value.
    ''' </summary>
    Shared Function DumpGridViewRowToHTML(gridview As GridView, rowHandle As Integer) As String

        Dim sb As New StringBuilder

        AppendTableHeader(sb)

        For Each col As DevExpress.XtraGrid.Columns.GridColumn In gridview.Columns

            Dim colDisplayName As String = If(String.IsNullOrWhiteSpace(col.Caption), col.FieldName, col.Caption)
            Dim fieldValue = gridview.GetRowCellDisplayText(rowHandle, col)
            AppendPreviewRow(sb, colDisplayName, fieldValue)

        Next

        ' The trailing break separates consecutive row tables when several rows are appended one
        ' after another.
        sb.Append("</table><br />")

        Return sb.ToString
    End Function

End Class
