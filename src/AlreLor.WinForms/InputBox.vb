' Builds its layout in code and is used through the shared Show and ShowPasswordBox. These create
' a form, fill in the prompt, title and default text, grow the form for long prompts and dispose
' it after the modal run.
Imports DevExpress.XtraEditors

''' <summary>
''' A one-line text prompt. Show returns the text entered, or Nothing when the user cancels.
''' </summary>
Public Class InputBox
    Inherits XtraForm

    Friend WithEvents lblPrompt As LabelControl
    Friend WithEvents txtValue As TextEdit
    Friend WithEvents btnOk As SimpleButton
    Friend WithEvents btnCancel As SimpleButton

    Public Sub New()
        ' Vertical auto-size keeps the width at 456, so a long prompt wraps and the label grows
        ' downward.
        lblPrompt = New LabelControl() With {.Location = New Point(12, 12), .AutoSizeMode = LabelAutoSizeMode.Vertical, .Width = 456}
        ' Anchored to the bottom like the buttons, so extra form height moves them down below the
        ' prompt.
        txtValue = New TextEdit() With {.Location = New Point(12, 90), .Width = 456, .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        btnOk = New SimpleButton() With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(312, 122), .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
        btnCancel = New SimpleButton() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(393, 122), .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
        Me.ClientSize = New Size(480, 156)
        Me.Controls.AddRange({lblPrompt, txtValue, btnOk, btnCancel})
        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Shared Function ShowPrompt(prompt As String, title As String, defaultValue As String, isPassword As Boolean) As String
        Using frm As New InputBox()
            frm.Text = title
            frm.lblPrompt.Text = prompt
            frm.txtValue.Text = If(defaultValue, "")
            If isPassword Then frm.txtValue.Properties.UseSystemPasswordChar = True
            ' Long prompts make the form taller, so the text box stays below the prompt.
            Dim extra As Integer = Math.Max(0, frm.lblPrompt.Height - 70)
            ' For example, a prompt label 100 px high gives extra = 30, so the form grows by 30
            ' px; a label up to 70 px high changes nothing.
            frm.Height += extra
            ' Cancel, Escape or closing the form yields Nothing, while an empty OK still returns
            ' "".
            If frm.ShowDialog(Form.ActiveForm) = DialogResult.OK Then Return frm.txtValue.Text
            Return Nothing
        End Using
    End Function

    Public Overloads Shared Function Show(prompt As String, title As String, Optional defaultValue As String = "") As String
        Return ShowPrompt(prompt, title, defaultValue, False)
    End Function

    Public Shared Function ShowPasswordBox(prompt As String, title As String) As String
        Return ShowPrompt(prompt, title, "", True)
    End Function

End Class
