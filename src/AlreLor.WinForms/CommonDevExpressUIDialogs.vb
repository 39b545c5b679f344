''' <summary>
''' Returns the chosen format string and its category name, or Nothing when the dialog is closed
''' without OK.
''' </summary>
Public Class CommonDevExpressUiDialogs

    Public Shared Function GetFormatString(format As String, parrent As ComponentModel.Component) As Tuple(Of String, String)
        'is the parrent form Is Nothing, or if parrent Is Nothing then use the mainform As the parrent
        If parrent Is Nothing OrElse TypeOf parrent IsNot ComponentModel.Component Then parrent = GlobalProperties.AppForms.MainForm
        ' If no main form is registered either, the active form is used as the owner instead.
        If parrent Is Nothing Then parrent = Form.ActiveForm

        Dim formatEdit = New DevExpress.XtraReports.Design.XRFormatStringEditorForm(format, parrent.Site, Nothing)

        Dim dlgTest = formatEdit.ShowDialog(parrent)
        If dlgTest = DialogResult.OK Then
            Return New Tuple(Of String, String)(formatEdit.EditValue, formatEdit.CategoryName)
        Else
            Return Nothing
        End If

    End Function

End Class
