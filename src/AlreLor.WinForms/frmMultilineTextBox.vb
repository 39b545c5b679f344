' Shows a monospaced multi-line editor above an OK/Cancel strip. Text is overridden to mean the
' memo's contents, so the window title is reached only through Caption, which writes the base
' Text. A caller sets Text and reads it back when the result is OK; only Cancel is bound to a key,
' so Enter is left to the text.
Imports DevExpress.XtraEditors

''' <summary>
''' A text editor window. Text is the edited text (the window title is Caption); OK keeps the
''' changes.
''' </summary>
Public Class frmMultilineTextBox
    Inherits XtraForm

    Friend WithEvents txtText As MemoEdit
    Friend WithEvents btnOk As SimpleButton
    Friend WithEvents btnCancel As SimpleButton

    Public Sub New()
        txtText = New MemoEdit() With {.Dock = DockStyle.Fill}
        txtText.Font = New Font(FontFamily.GenericMonospace, 9.0!)
        Dim pnlButtons As New Panel() With {.Dock = DockStyle.Bottom, .Height = 36}
        btnOk = New SimpleButton() With {.Text = "OK", .DialogResult = DialogResult.OK, .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Top}
        btnCancel = New SimpleButton() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Top}
        pnlButtons.Controls.AddRange({btnOk, btnCancel})
        Me.ClientSize = New Size(640, 440)
        ' The panel is not docked yet, so its width is the default Panel width of 200. OK lands at
        ' 38 and Cancel at 119, leaving a 6-pixel gap between them and at the right edge, and the
        ' right anchors keep those gaps as the panel widens.
        btnOk.Location = New Point(pnlButtons.Width - 162, 6)
        btnCancel.Location = New Point(pnlButtons.Width - 81, 6)
        Me.Controls.Add(txtText)
        Me.Controls.Add(pnlButtons)
        Me.CancelButton = btnCancel
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Caption = "Text"
    End Sub

    Public Property Caption As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
        End Set
    End Property

    Public Overrides Property Text As String
        Get
            ' While txtText is not yet created, Text falls back to the base title.
            Return If(txtText Is Nothing, MyBase.Text, txtText.Text)
        End Get
        Set(value As String)
            If txtText Is Nothing Then
                MyBase.Text = value
            Else
                txtText.Text = value
            End If
        End Set
    End Property

    Public Property [ReadOnly] As Boolean
        Get
            Return txtText.Properties.ReadOnly
        End Get
        Set(value As Boolean)
            txtText.Properties.ReadOnly = value
            ' Hiding OK in read-only mode leaves Cancel as the only button that closes the window.
            btnOk.Visible = Not value
        End Set
    End Property
End Class
