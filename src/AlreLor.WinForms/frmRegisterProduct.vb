' Collects an order ID, license code, licensee name and optional company, and hands them to the
' license service. Register has no DialogResult of its own, so Enter or a click runs the checks
' first. The window closes with OK only after the service returns True; a refusal or an exception
' leaves it open for another try.
Imports DevExpress.XtraEditors
Imports AlreLor.Services.RunningApplication

''' <summary>
''' Product registration: order id, license code and licensee go to the license service; the
''' dialog closes with OK only when the service accepts them.
''' </summary>
Public Class frmRegisterProduct
    Inherits XtraForm

    Friend WithEvents txtOrderId As TextEdit
    Friend WithEvents txtLicenseCode As TextEdit
    Friend WithEvents txtUserName As TextEdit
    Friend WithEvents txtCompany As TextEdit
    Friend WithEvents btnRegister As SimpleButton
    Friend WithEvents btnCancel As SimpleButton

    Public Sub New()
        Dim y As Integer = 12
        ' Each call adds a label and a 260-wide text box at the current y, then moves y down 32.
        ' The four rows sit at 12, 44, 76 and 108, and y ends at 140, which places the buttons at
        ' 144 and makes the client area 180 high.
        Dim addRow = Function(caption As String) As TextEdit
                         Me.Controls.Add(New LabelControl() With {.Text = caption, .Location = New Point(12, y + 3)})
                         Dim t As New TextEdit() With {.Location = New Point(120, y), .Width = 260}
                         Me.Controls.Add(t)
                         y += 32
                         Return t
                     End Function
        txtOrderId = addRow("Order ID:")
        txtLicenseCode = addRow("License code:")
        txtUserName = addRow("Licensed to:")
        txtCompany = addRow("Company:")
        btnRegister = New SimpleButton() With {.Text = "Register", .Location = New Point(224, y + 4), .Width = 75}
        btnCancel = New SimpleButton() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(305, y + 4), .Width = 75}
        Me.Controls.AddRange({btnRegister, btnCancel})
        Me.ClientSize = New Size(392, y + 40)
        Me.Text = "Product registration"
        Me.AcceptButton = btnRegister
        Me.CancelButton = btnCancel
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Sub btnRegister_Click(sender As Object, e As EventArgs) Handles btnRegister.Click
        Try
            ' Company is not required, but the other three must hold more than white space before
            ' the service is called.
            If String.IsNullOrWhiteSpace(txtOrderId.Text) OrElse String.IsNullOrWhiteSpace(txtLicenseCode.Text) OrElse String.IsNullOrWhiteSpace(txtUserName.Text) Then
                GlobalProperties.MessageBoxes.ShowError("Please enter the order ID, the license code and the name the license is issued to.", "Product registration")
                Return
            End If
            ' Values are trimmed before sending, and If(..., "") guards the company text against
            ' Nothing.
            If RegisterApplication(txtOrderId.Text.Trim, txtLicenseCode.Text.Trim, txtUserName.Text.Trim, If(txtCompany.Text, "").Trim) Then
                GlobalProperties.MessageBoxes.ShowInfo("Thank you. The product is registered.", "Product registration")
                ' Setting DialogResult before Close is what makes ShowDialog return OK; Cancel
                ' gets its result from the button itself.
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                GlobalProperties.MessageBoxes.ShowError("The registration failed. Please check the order ID, the license code and the licensee name.", "Product registration")
            End If
        Catch ex As Exception
            ' Failures in the service lookup or the registration call are reported here, and the
            ' dialog stays open.
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Function RegisterApplication(orderId As String, regCode As String, userName As String, companyName As String) As Boolean
        ' The service is looked up on each call through the shared registry.
        Return ServiceProviders.Instance.GetProvider(Of ILicenseHelpersService).RegisterApplication(orderId, regCode, userName, companyName)
    End Function
End Class
