' Builds the dialog entirely in code. The constructor lays out a label, a bounded number box and
' OK/Cancel buttons, and keeps the editor for the OK handler, which moves the editor's selected
' view to the chosen line. Cancel closes without moving the caret.
Namespace SyntaxEditor
''' <summary>
''' Asks for a line number (1 to the number of lines) and moves the editor's caret to that line.
''' </summary>
Public Class GoToLineForm
    Inherits DevExpress.XtraEditors.XtraForm

    Private ReadOnly syntaxEditor_Renamed As ActiproSoftware.SyntaxEditor.SyntaxEditor

    Public WithEvents lblLineNumber As System.Windows.Forms.Label
    Public WithEvents numLineNumber As System.Windows.Forms.NumericUpDown
    Public WithEvents btnOk As DevExpress.XtraEditors.SimpleButton
    Public WithEvents btnCancel As DevExpress.XtraEditors.SimpleButton

    Public Sub New(ByVal syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor)
        syntaxEditor_Renamed = syntaxEditor
        ' Clamped to at least 1, so an empty document still gets a Maximum of 1, which is not
        ' below the Minimum of 1.
        Dim lineCount As Integer = Math.Max(1, syntaxEditor.Document.Lines.Count)

        lblLineNumber = New System.Windows.Forms.Label With {.AutoSize = True, .Location = New Point(12, 12), .Text = String.Format("Line number (1 - {0}):", lineCount)}
        numLineNumber = New System.Windows.Forms.NumericUpDown With {.Location = New Point(12, 34), .Width = 260, .Minimum = 1, .Maximum = lineCount}
        ' The caret line is 0-based, so 1 is added. Min keeps the value within Maximum; a caret on
        ' line index 9 shows 10.
        numLineNumber.Value = Math.Min(lineCount, syntaxEditor.Caret.DocumentPosition.Line + 1)
        btnOk = New DevExpress.XtraEditors.SimpleButton With {.Text = "OK", .Location = New Point(116, 68), .Size = New Size(75, 25)}
        ' Cancel closes the form through its DialogResult alone. OK has no DialogResult, so its
        ' click handler sets one.
        btnCancel = New DevExpress.XtraEditors.SimpleButton With {.Text = "Cancel", .Location = New Point(197, 68), .Size = New Size(75, 25), .DialogResult = DialogResult.Cancel}

        Me.Text = "Go To Line"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(284, 105)
        Me.Controls.AddRange(New Control() {lblLineNumber, numLineNumber, btnOk, btnCancel})
        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' The number shown is 1-based; the view's GoToLine takes the 0-based line index.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' Entering 10 moves to line index 9.
        syntaxEditor_Renamed.SelectedView.GoToLine(CInt(numLineNumber.Value) - 1)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
End Namespace
