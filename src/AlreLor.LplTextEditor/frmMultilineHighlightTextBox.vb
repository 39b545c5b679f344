''' <summary>
''' A window around one ucLplTextEditor with OK and Cancel buttons. Text is the editor's text (not
''' the caption); OK closes with DialogResult.OK. With HideFormOnClosing the window is hidden
''' instead of closed when the user closes it, so it can be shown again.
''' </summary>
Public Class frmMultilineHighlightTextBox
    Inherits DevExpress.XtraEditors.XtraForm

    Public WithEvents txtEditor As SyntaxEditor.ucLplTextEditor
    Public WithEvents btnOk As DevExpress.XtraEditors.SimpleButton
    Public WithEvents btnCancel As DevExpress.XtraEditors.SimpleButton
    Private ReadOnly pnlButtons As System.Windows.Forms.Panel

    Public Property HideFormOnClosing As Boolean = False

    Public Sub New()
        txtEditor = New SyntaxEditor.ucLplTextEditor With {.Dock = DockStyle.Fill}
        btnOk = New DevExpress.XtraEditors.SimpleButton With {.Text = "OK", .Size = New Size(90, 27), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        btnCancel = New DevExpress.XtraEditors.SimpleButton With {.Text = "Cancel", .Size = New Size(90, 27), .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}
        pnlButtons = New System.Windows.Forms.Panel With {.Dock = DockStyle.Bottom, .Height = 40}
        pnlButtons.Controls.AddRange(New Control() {btnOk, btnCancel})

        MyBase.Text = "Text Editor"
        Me.ClientSize = New Size(900, 600)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Controls.Add(txtEditor)
        Me.Controls.Add(pnlButtons)
        Me.CancelButton = btnCancel
        btnOk.Location = New Point(pnlButtons.Width - 196, 7)
        btnCancel.Location = New Point(pnlButtons.Width - 100, 7)
    End Sub

    ''' <summary>
    ''' The editor text. It shadows the caption, which the window and the forms service keep reading
    ''' through Form.Text (MyBase.Text here).
    ''' </summary>
    Public Shadows Property Text As String
        Get
            If txtEditor Is Nothing Then Return MyBase.Text
            Return txtEditor.Text
        End Get
        Set(value As String)
            If txtEditor Is Nothing Then MyBase.Text = value Else txtEditor.Text = value
        End Set
    End Property

    Public Property [ReadOnly] As Boolean
        Get
            Return txtEditor.ReadOnlyMode
        End Get
        Set(value As Boolean)
            txtEditor.ReadOnlyMode = value
        End Set
    End Property

    ''' <summary>
    ''' Loads at most maxLines lines of the file, moves to line lineNo (1-based) and picks the view
    ''' from the extension. The caption shows the file name.
    ''' </summary>
    Public Sub OpenFile(fname As String, Optional lineNo As Integer = 1, Optional maxLines As Integer = 100000)
        txtEditor.OpenFile(fname, lineNo, maxLines)
        MyBase.Text = IO.Path.GetFileName(fname) & If(txtEditor.FileTruncated, " (first " & maxLines & " lines)", "")
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Me.DialogResult = DialogResult.OK
        If Not Me.Modal Then Me.Close()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If HideFormOnClosing AndAlso Not Me.Modal AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
