' Shows an About dialog. Its body is an RTF resource whose placeholder tokens are replaced by the
' application's name, version, the current year and marketing links and texts. The registration
' group is set up from the current license state. Loading does all setup in one pass: license
' checks first decide whether a new key may be entered, then the RTF is loaded, read back as raw
' RTF, rewritten with String.Replace and written back. Link clicks inside the document, on the
' label and on the share buttons open URLs through the shell, each inside a Try block that passes
' failures to the shared exception handler. A key entered here is checked locally and then handed
' to the registration form, and a successful registration also closes this dialog.
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit
Imports AlreLor.AppSettings
Imports AlreLor.Helpers
Imports AlreLor.Services.RunningApplication
Imports AlreLor.Shared.Common
Imports AlreLor.Cryptography
Imports AlreLor.ExceptionHandling
Imports AlreLor.WinForms.SkinHelpers
Imports AlreLor.Windows.Forms

Public Class frmAbout
    ''' <summary>
    ''' Optional text for the App.Description placeholder. When it is null or empty at load time,
    ''' the marketing service's description is used instead, so it must be set before the form loads
    ''' to take effect.
    ''' </summary>
    Public Property ApplicationDescription As String = Nothing

    Private Sub UltraButton1_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            AlreLor.Utilities.ShellHelpers.Open(AppContext.Extensions.Marketing.GetUrl(IMarketingHelperService.MarketingHelperType.AlreLorWebSite))
        Catch ex As Exception
            ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub LinkLabel2_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            AlreLor.Utilities.ShellHelpers.Open("mailto:support@vendor.example")
        Catch ex As Exception
            ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the typed key in three steps: a key that is blank after trimming shows an error, a
    ''' key the license service reports as older shows an upgrade notice, and any other key opens
    ''' the registration form prefilled with it.
    ''' </summary>
    Private Sub btnRegister_Click(sender As Object, e As EventArgs) Handles btnRegister.Click
        Try
            If txtRegistrationKey.Text.Trim = "" Then
                MessageBoxes.ShowError("Please enter your license code.", "Product registration")
            ElseIf CommonServiceProviders.AppContext.Extensions.License.IsOlderCode(txtRegistrationKey.Text.Trim) Then
                MessageBoxes.ShowInfo($"Your code is for previous version of {AppContext.ApplicationName}. You have to buy a new license for LPL {AppContext.ApplicationVersionShort}. You can use this coupon code {Symmetric.QuickDecrypt("")} to get 50% discount on your order if you like. If you feel like you already paid enough than what you got here, feel free to download previous version of {AppContext.ApplicationVersionShort}.{vbCrLf}{vbCrLf}We are very sorry for any inconveniences.", "Product registration")
            Else
                Dim editor As New frmRegisterProduct
                ' The key is passed untrimmed, while both checks above use the trimmed value.
                editor.txtLicenseCode.Text = txtRegistrationKey.Text
                Dim dlgResult = HelpersUI.ShowDialog(editor)

                ' Only an OK result closes the About dialog, so cancelling registration leaves it
                ' open for another attempt.
                If dlgResult = DialogResult.OK Then
                    Me.Close()
                End If
            End If
        Catch ex As Exception
            ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the registration group from the license, then builds the displayed document. The RTF
    ''' substitution must run after LoadDocument because it works on the control's RtfText.
    ''' </summary>
    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        btnOK.ImageOptions.Image = Instance.GetCommonImage16x16(CommonImages.Ok)


        ' With no extensions or with a USB license there is no key entry: the group stays enabled
        ' but its button and textbox are hidden. When Extensions is Nothing, the null-conditional
        ' chain makes the group caption Nothing.
        If CommonServiceProviders.AppContext?.Extensions Is Nothing OrElse
            CommonServiceProviders.AppContext?.Extensions?.License.LicenseType = ILicenseHelpersService.LicenseTypeEnum.USB Then
            grpRegister.Text = CommonServiceProviders.AppContext?.Extensions?.License.EditionName
            grpRegister.Enabled = True
            btnRegister.Visible = False
            txtRegistrationKey.Visible = False
            HyperlinkLabelControl1.Text = "Click here to visit the web site"
        Else
            grpRegister.Text = CommonServiceProviders.AppContext.Extensions.License.EditionName
            ' Registered, non-trial licenses lock the group when no standard edition exists or the
            ' license already is standard. A registered standard trial instead keeps the group
            ' enabled with an upgrade prompt. Any other state leaves the group's Enabled flag and
            ' the label text unchanged here.
            If CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct AndAlso
                CommonServiceProviders.AppContext.Extensions.License.LicenseType <> ILicenseHelpersService.LicenseTypeEnum.Trial AndAlso
                (Not CommonServiceProviders.AppContext.Extensions.License.IsStandardEditionAvailible OrElse
                CommonServiceProviders.AppContext.Extensions.License.LicenseType = ILicenseHelpersService.LicenseTypeEnum.Standard) Then

                'if registration key exists and it's entered successfully and it is not standard edition then don't allow entering of new keys and dont show Purchase button
                HyperlinkLabelControl1.Text = "Thank you"
                grpRegister.Enabled = False
            ElseIf CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct AndAlso CommonServiceProviders.AppContext.Extensions.License.LicenseType = ILicenseHelpersService.LicenseTypeEnum.StandardTrial Then
                'if it is a standard trial then show Purchase button
                HyperlinkLabelControl1.Text = "Upgrade to Professional Edition now"
                grpRegister.Enabled = True
            End If
        End If

        ' Enter triggers OK, which only closes the form.
        Me.AcceptButton = btnOK
        RichEditControl1.ReadOnly = True
        Using aboutStream = GetEntryOrCallingAssemblyResourceStream("About.rtf", True)
            RichEditControl1.LoadDocument(aboutStream)
        End Using
        ' Replace works on the raw RTF markup, so a token is substituted only where it appears as
        ' one contiguous run of characters; for example, a version of 2.1.0 turns each
        ' vMaj.Min.Patch into 2.1.0. The year comes from the local clock at load time.
        Dim rtfText = RichEditControl1.RtfText.Replace("vMaj.Min.Patch", AppContext.ApplicationVersion) _
                                   .Replace("Y.E.A.R.", Date.Today.Year.ToString) _
                                   .Replace("App.Name", AppContext.ApplicationName)
        If AppContext?.Extensions?.Marketing IsNot Nothing Then
            rtfText = rtfText.Replace("https://AppUrl.com", AppContext.Extensions.Marketing.GetUrl(IMarketingHelperService.MarketingHelperType.WebSite))
            rtfText = rtfText.Replace("https://AppUrl.FollowUsOnTwitter.com", AppContext.Extensions.Marketing.GetUrl(IMarketingHelperService.MarketingHelperType.FollowUsOnTwitter))
            rtfText = rtfText.Replace("https://AppUrl.LikeOurFacebookPage.com", AppContext.Extensions.Marketing.GetUrl(IMarketingHelperService.MarketingHelperType.LikeOurFacebookPage))
            rtfText = rtfText.Replace("https://AppUrl.AlreLorWebSite.com", AppContext.Extensions.Marketing.GetUrl(IMarketingHelperService.MarketingHelperType.AlreLorWebSite))
            rtfText = rtfText.Replace("https://AppUrl.ShareOnFacebook.com", AppContext.Extensions.Marketing.GetUrl(IMarketingHelperService.MarketingHelperType.ShareOnFacebook))
            rtfText = rtfText.Replace("https://AppUrl.TweetAbout.com", AppContext.Extensions.Marketing.GetUrl(IMarketingHelperService.MarketingHelperType.TweetAboutApp))
            rtfText = rtfText.Replace("https://AppUrl.ShareOnLinkedIn.com", AppContext.Extensions.Marketing.GetUrl(IMarketingHelperService.MarketingHelperType.ShareOnLinkedIn))
            rtfText = rtfText.Replace("https://AppUrl.BuyUrl.com", AppContext.Extensions.Marketing.GetUrl(IMarketingHelperService.MarketingHelperType.Purchase))
            rtfText = rtfText.Replace("App.Slogan", AppContext.Extensions.Marketing.GetText(IMarketingHelperService.MarketingHelperType.ApplicationSlogan))

            'if application description is already set then don't overwrite it
            If String.IsNullOrEmpty(ApplicationDescription) Then
                rtfText = rtfText.Replace("App.Description", AppContext.Extensions.Marketing.GetText(IMarketingHelperService.MarketingHelperType.AppDescription))
            Else
                rtfText = rtfText.Replace("App.Description", ApplicationDescription)
            End If
        End If

        ' Assigning RtfText reloads the document with the substituted markup, replacing what
        ' LoadDocument produced.
        RichEditControl1.RtfText = rtfText
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Marking the event handled stops the control's own link handling, so every link click goes
    ''' through this method.
    ''' </summary>
    Private Sub RichEditControl1_HyperlinkClick(sender As Object, e As DevExpress.XtraRichEdit.HyperlinkClickEventArgs) Handles RichEditControl1.HyperlinkClick
        Try
            e.Handled = True
            ' This one URI switches content in place: the About text is replaced by the
            ' open-source notices in the same control, and the placeholder substitution done at
            ' load is not applied to them.
            If e.Hyperlink.NavigateUri = "file://open-source-software" Then
                Using openSourceInfo = GetCallingAssemblyResourceStream("OpenSourceInfo.rtf")
                    RichEditControl1.LoadDocument(openSourceInfo)
                End Using
            Else
                AlreLor.Utilities.ShellHelpers.Open(e.Hyperlink.NavigateUri)
            End If
        Catch ex As Exception
            ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the purchase URL whatever text the load step put on the label.
    ''' </summary>
    Private Sub HyperlinkLabelControl1_Click(sender As Object, e As EventArgs) Handles HyperlinkLabelControl1.Click
        Try
            AlreLor.Utilities.ShellHelpers.Open(MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.Purchase))
        Catch ex As Exception
            ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The share buttons differ only in which marketing URL type they open. They use
    ''' MarketingHelpers, not the context's marketing service used during load.
    ''' </summary>
    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Try
            AlreLor.Utilities.ShellHelpers.Open(MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.TweetAboutApp))
        Catch ex As Exception
            ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub SimpleButton3_Click(sender As Object, e As EventArgs) Handles SimpleButton3.Click
        Try
            AlreLor.Utilities.ShellHelpers.Open(MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.ShareOnFacebook))
        Catch ex As Exception
            ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Try
            AlreLor.Utilities.ShellHelpers.Open(MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.ShareOnLinkedIn))
        Catch ex As Exception
            ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub
End Class
