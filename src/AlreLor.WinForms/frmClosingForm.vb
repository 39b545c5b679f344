' Builds its controls in code and is shown through ShowClosingForm, which creates the form, fills
' the label from the application context's trial data unless a text is passed in, and shows it
' modally. Buy opens the marketing purchase address and leaves the form open. Register opens the
' registration dialog and closes this form only when that dialog returns OK.
Imports DevExpress.XtraEditors
Imports AlreLor.Services.RunningApplication

''' <summary>
''' Shown when an unregistered or trial copy closes: how many trial days are left (or that the
''' trial has expired) with links to buy and to register.
''' </summary>
Public Class frmClosingForm
    Inherits XtraForm

    Friend WithEvents lblInfo As LabelControl
    Friend WithEvents btnBuy As SimpleButton
    Friend WithEvents btnRegister As SimpleButton
    Friend WithEvents btnClose As SimpleButton

    Public Sub New()
        lblInfo = New LabelControl() With {.Location = New Point(12, 12), .AutoSizeMode = LabelAutoSizeMode.Vertical, .Width = 396}
        btnBuy = New SimpleButton() With {.Text = "Buy now", .Location = New Point(171, 120), .Width = 75}
        btnRegister = New SimpleButton() With {.Text = "Register", .Location = New Point(252, 120), .Width = 75}
        ' Close carries DialogResult.Cancel and is also the CancelButton, so both the button and
        ' Esc end ShowDialog without a click handler.
        btnClose = New SimpleButton() With {.Text = "Close", .DialogResult = DialogResult.Cancel, .Location = New Point(333, 120), .Width = 75}
        Me.Controls.AddRange({lblInfo, btnBuy, btnRegister, btnClose})
        Me.ClientSize = New Size(420, 156)
        Me.CancelButton = btnClose
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>
    ''' The text, when given, replaces the trial message.
    ''' </summary>
    Public Shared Sub ShowClosingForm(owner As IWin32Window, text As String)
        Using frm As New frmClosingForm()
            Dim ctx = GlobalProperties.AppContext
            frm.Text = ctx.ApplicationName
            If String.IsNullOrWhiteSpace(text) Then
                Dim ext = ctx.Extensions
                ' Whole days from today to the first-run date of the last major version plus
                ' TrialPeriod, e.g. a first run 25 days ago with a 30-day period gives 5, and 31
                ' days ago gives -1.
                Dim daysLeft As Integer = ext.DateFirstRun.DateFirstRunLastMajorVersion.AddDays(ext.TrialPeriod).Subtract(Date.Today).Days
                ' Either the expired flag or a negative count shows the expired text; a count of
                ' exactly 0 still shows the days-left text.
                If ext.IsTrialExpired OrElse daysLeft < 0 Then
                    text = $"Thank you for trying {ctx.ApplicationName}. The {ext.TrialPeriod} days trial period has expired. Please buy a license to keep using it."
                Else
                    text = $"Thank you for trying {ctx.ApplicationName}. {daysLeft} days of the {ext.TrialPeriod} days trial period are left. If you like it, please buy a license."
                End If
            End If
            frm.lblInfo.Text = text
            frm.ShowDialog(owner)
        End Using
    End Sub

    Private Sub btnBuy_Click(sender As Object, e As EventArgs) Handles btnBuy.Click
        Try
            ' A failure to build or open the address goes to the exception handler, and the form
            ' stays open.
            AlreLor.Utilities.ShellHelpers.Open(GlobalProperties.MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.BuyNow))
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub btnRegister_Click(sender As Object, e As EventArgs) Handles btnRegister.Click
        ' Any result other than OK keeps this form open.
        If HelpersUI.ShowDialog(New frmRegisterProduct, Me) = DialogResult.OK Then Me.Close()
    End Sub
End Class
