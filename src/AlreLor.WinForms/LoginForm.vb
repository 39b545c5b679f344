' Builds a fixed dialog in code whose UserName and Password properties read and write the two text
' boxes directly. A caller can therefore prefill them, run ShowDialog and read them back. OK and
' Cancel close the dialog through their DialogResult.
Imports DevExpress.XtraEditors

''' <summary>
''' Asks for a user name and password.
''' </summary>
Public Class LoginForm
    Inherits XtraForm

    Friend WithEvents txtUserName As TextEdit
    Friend WithEvents txtPassword As TextEdit
    Friend WithEvents btnOk As SimpleButton
    Friend WithEvents btnCancel As SimpleButton

    Public Sub New()
        Dim lblUser As New LabelControl() With {.Text = "User name:", .Location = New Point(12, 15)}
        Dim lblPassword As New LabelControl() With {.Text = "Password:", .Location = New Point(12, 47)}
        txtUserName = New TextEdit() With {.Location = New Point(100, 12), .Width = 220}
        txtPassword = New TextEdit() With {.Location = New Point(100, 44), .Width = 220}
        txtPassword.Properties.UseSystemPasswordChar = True
        btnOk = New SimpleButton() With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(164, 80), .Width = 75}
        btnCancel = New SimpleButton() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(245, 80), .Width = 75}
        Me.Text = "Login"
        Me.ClientSize = New Size(332, 114)
        Me.Controls.AddRange({lblUser, lblPassword, txtUserName, txtPassword, btnOk, btnCancel})
        ' Enter triggers OK and Escape triggers Cancel.
        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Property UserName As String
        Get
            Return txtUserName.Text
        End Get
        Set(value As String)
            txtUserName.Text = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return txtPassword.Text
        End Get
        Set(value As String)
            txtPassword.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Focus goes to the user name when it is empty, else to the password, so with a prefilled name
    ''' the user can type the password at once.
    ''' </summary>
    Private Sub LoginForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If String.IsNullOrEmpty(UserName) Then txtUserName.Focus() Else txtPassword.Focus()
    End Sub
End Class
