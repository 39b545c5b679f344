' A DevExpress wizard form that walks the user through choosing a usage type, then entering a
' trial or activation key, confirming an existing license, or finishing with a free educational or
' personal registration. On load, placeholder tokens in labels, checkbox captions and page texts
' are replaced with the application name, links and the trial length. Navigation is steered in
' SelectedPageChanging, which redirects e.Page or cancels the move based on the license type,
' AllowFreePerosnaolAndEducationalUse and the checked usage boxes. It also writes the IsActivated
' config value when a step succeeds, and FinishClick writes it again and registers the free usage
' choices.
Imports DevExpress.XtraWizard
Imports AlreLor.ServiceProviders
Imports AlreLor.Services.RunningApplication
Imports AlreLor.WinForms.WinHelpers

Public Class frmActivationWizard

    ''' <summary>
    ''' The prefix a typed key must start with: the code name upper-cased plus "TRIAL-". Input is
    ''' trimmed and upper-cased before comparison, so the case the user types does not matter. This
    ''' is a field initializer, so AppContext must already be set up when the form is constructed.
    ''' </summary>
    Private m_TeialAkticationKeyStart As String = GlobalProperties.AppContext.ApplicationCodeName.ToUpper & "TRIAL-"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' The URL is fetched from the marketing service on every read rather than cached.
    ''' </summary>
    Private ReadOnly Property BuyNowUrl As String
        Get
            Return ServiceProviders.Instance.GetProvider(Of IMarketingHelperService)().GetUrl(IMarketingHelperService.MarketingHelperType.BuyNow)
        End Get
    End Property

    ''' <summary>
    ''' Defaults to True. When False, moving forward from the usage page jumps to the activation
    ''' page, and moving back onto the usage page goes to the welcome page instead.
    ''' </summary>
    Public Property AllowFreePerosnaolAndEducationalUse As Boolean = True

    Private Sub frmActivationWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = GlobalProperties.AppContext.ApplicationNameAndVersion & " activation wizard"
        ' The completion page cannot be left backwards; the backward branch of
        ' SelectedPageChanging enforces the same rule.
        CompletionWizardPage1.AllowBack = False

        DxErrorProvider1.SetError(TextEdit1, "")

        ' Maps placeholder words in the designer texts to their runtime values; every pair is
        ' applied to every text below.
        Dim replaceLines As New Dictionary(Of String, String)
        With replaceLines

            ' With a debugger attached the request link points at a local endpoint. Both variants
            ' pass the lower-cased code name followed by "-ak" as the argument.
            If Debugger.IsAttached Then
                .Add("REQUESTACTIVATIONKEY", String.Format("http://localhost:5420/redirect.aspx?arg={0}-ak", GlobalProperties.AppContext.ApplicationCodeName.ToLower))
            Else
                .Add("REQUESTACTIVATIONKEY", String.Format("https://www.vendor-site.example/redirect.aspx?arg={0}-ak", GlobalProperties.AppContext.ApplicationCodeName.ToLower))
            End If


            .Add("BUYNOWLINK", BuyNowUrl)
            .Add("APPNAME", GlobalProperties.AppContext.ApplicationName)
            ' A trial period of 9999 is shown as UNLIMITED; any other value, for example 30, is
            ' converted to the string "30".
            .Add("TRIALDAYS", If(GlobalProperties.AppContext.Extensions.TrialPeriod = 9999, "UNLIMITED", GlobalProperties.AppContext.Extensions.TrialPeriod))

        End With

        For Each replaceLine As KeyValuePair(Of String, String) In replaceLines
            chkUseComercial.Text = chkUseComercial.Text.Replace(replaceLine.Key, replaceLine.Value)
            chkUsePerosnal.Text = chkUsePerosnal.Text.Replace(replaceLine.Key, replaceLine.Value)
            chkUseGovOrEdu.Text = chkUseGovOrEdu.Text.Replace(replaceLine.Key, replaceLine.Value)
            lblCommercialUse.Text = lblCommercialUse.Text.Replace(replaceLine.Key, replaceLine.Value)
            lblPersonalUse.Text = lblPersonalUse.Text.Replace(replaceLine.Key, replaceLine.Value)
            lblGovEduUse.Text = lblGovEduUse.Text.Replace(replaceLine.Key, replaceLine.Value)
            lblActivationInfo.Text = lblActivationInfo.Text.Replace(replaceLine.Key, replaceLine.Value)
            lblPurchasingInfo.Text = lblPurchasingInfo.Text.Replace(replaceLine.Key, replaceLine.Value)
            lblTrialPeriodInfo.Text = lblTrialPeriodInfo.Text.Replace(replaceLine.Key, replaceLine.Value)
            WelcomeWizardPage1.IntroductionText = WelcomeWizardPage1.IntroductionText.Replace(replaceLine.Key, replaceLine.Value)
            CompletionWizardPage1.FinishText = CompletionWizardPage1.FinishText.Replace(replaceLine.Key, replaceLine.Value)

            ' TryCast skips pages that are not WizardPage, so only ordinary pages get their Text
            ' and DescriptionText rewritten here.
            For Each basePage As BaseWizardPage In WizardControl1.Pages
                Dim page As WizardPage = TryCast(basePage, WizardPage)
                If page IsNot Nothing Then
                    page.Text = page.Text.Replace(replaceLine.Key, replaceLine.Value)
                    page.DescriptionText = page.DescriptionText.Replace(replaceLine.Key, replaceLine.Value)
                End If
            Next

        Next
    End Sub

    ''' <summary>
    ''' e.Page is the target page and e.PrevPage is the page being left. The blocks run in sequence,
    ''' so a redirect made by an earlier block is seen by the later ones. For example, with free use
    ''' disabled, leaving the usage page sets e.Page to the activation page, and the activation
    ''' block then handles that same event.
    ''' </summary>
    Private Sub WizardControl1_SelectedPageChanging(sender As Object, e As DevExpress.XtraWizard.WizardPageChangingEventArgs) Handles WizardControl1.SelectedPageChanging
        If e.Direction = Direction.Forward Then
            If e.Page Is wzrdPageUsageType Then
                If Not AllowFreePerosnaolAndEducationalUse Then
                    e.Page = wzrdActivationPage
                End If
            End If

            If e.Page Is wzrdActivationPage Then
                ' A trial license goes straight to the key-entry page. Otherwise, when free use is
                ' allowed, personal use reuses the key-entry page relabelled as activation, with
                ' Back disabled, and government or education use goes to completion.
                If GlobalProperties.AppContext.Extensions.License.LicenseType = ILicenseHelpersService.LicenseTypeEnum.Trial Then
                    e.Page = wzrdEnterTrial


                Else
                    If AllowFreePerosnaolAndEducationalUse Then
                        If chkUsePerosnal.Checked Then
                            e.Page = wzrdEnterTrial
                            wzrdEnterTrial.AllowBack = False

                            ' These replacements change the control texts in place, so the
                            ' relabelling stays for the rest of the form's life.
                            lblActivationInfo.Text = lblActivationInfo.Text.
                                                     Replace("trial", "activation").
                                                     Replace("Trial", "Activation").
                                                     Replace("TRIAL", "ACTIVATION").
                                                     Replace("Trial License Key", "Personal License Activation Code")
                            lblEnterTrialKey.Text = lblEnterTrialKey.Text.
                                                    Replace("trial", "activation").
                                                    Replace("Trial", "Activation").
                                                    Replace("TRIAL", "ACTIVATION")

                            wzrdEnterTrial.Text = wzrdEnterTrial.Text.
                                                  Replace("trial", "activation").
                                                  Replace("Trial", "Activation").
                                                  Replace("TRIAL", "ACTIVATION")

                            wzrdEnterTrial.DescriptionText = wzrdEnterTrial.DescriptionText.
                                                            Replace("DAYSOFTRIAL", "unlimited").
                                                            Replace("trial", "activation").
                                                            Replace("Trial", "Activation").
                                                            Replace("TRIAL", "ACTIVATION")
                        Else
                            ' For non-personal use, the DAYSOFTRIAL placeholder receives the
                            ' configured trial period instead of "unlimited".
                            wzrdEnterTrial.DescriptionText = wzrdEnterTrial.DescriptionText.
                                                            Replace("DAYSOFTRIAL", GlobalProperties.AppContext.Extensions.TrialPeriod).
                                                            Replace("trial", "activation").
                                                            Replace("Trial", "Activation").
                                                            Replace("TRIAL", "ACTIVATION")

                        End If

                        ' Government or education use overrides any earlier redirect; the actual
                        ' registration happens in FinishClick.
                        If chkUseGovOrEdu.Checked Then
                            e.Page = CompletionWizardPage1
                        End If

                    End If
                End If

            End If

            ' When leaving the activation page with chkLicensed checked, an existing registration
            ' marks the product activated and jumps to completion. Otherwise the register dialog
            ' must return OK, or the move is cancelled.
            If e.PrevPage Is wzrdActivationPage Then
                If chkLicensed.Checked Then
                    If e.Page Is CompletionWizardPage1 Then
                        Return
                    End If

                    If GlobalProperties.AppContext.Extensions.License.IsRegisteredProduct Then
                        GlobalProperties.Configuration.SetConfig("IsActivated", True.ToString)
                        e.Page = CompletionWizardPage1
                    Else
                        If WinForms.HelpersUI.ShowDialog(New frmRegisterProduct, Me) = DialogResult.OK Then
                            GlobalProperties.Configuration.SetConfig("IsActivated", True.ToString)
                            e.Page = CompletionWizardPage1
                        Else
                            e.Cancel = True
                            Return
                        End If
                    End If

                End If
            End If

            ' Leaving the key-entry page accepts any key with the expected prefix. The Return
            ' stops the later checks whether the key was accepted or rejected.
            If e.PrevPage Is wzrdEnterTrial Then
                DxErrorProvider1.SetError(TextEdit1, "")

                If TextEdit1.Text.Trim.ToUpper.StartsWith(m_TeialAkticationKeyStart) Then
                    GlobalProperties.Configuration.SetConfig("IsActivated", True.ToString)
                    e.Page = CompletionWizardPage1
                Else
                    DxErrorProvider1.SetError(TextEdit1, "Invalid trial key. Please click on Request Free trial to get your Trial Key.")
                    e.Cancel = True
                End If
                Return

            End If

        ElseIf e.Direction = Direction.Backward Then
            ' Backward moves out of the completion page are refused with a message.
            If e.PrevPage Is CompletionWizardPage1 Then
                GlobalProperties.MessageBoxes.ShowInfo("You can't move back from this screen.", "")
                e.Cancel = True
                Return
            End If

            If e.Page Is wzrdActivationPage Then
                ' With a trial license, going back onto the activation page lands on the usage
                ' page instead, which the next block then handles.
                If GlobalProperties.AppContext.Extensions.License.LicenseType = ILicenseHelpersService.LicenseTypeEnum.Trial Then
                    e.Page = wzrdPageUsageType
                End If
            End If

            ' With free use disabled, the usage page is skipped and the wizard returns to the
            ' welcome page. With free use enabled, the backward move is refused.
            If e.Page Is wzrdPageUsageType Then
                If Not AllowFreePerosnaolAndEducationalUse Then
                    e.Page = WelcomeWizardPage1
                Else
                    GlobalProperties.MessageBoxes.ShowInfo("You can't move back from this screen.", "")
                    e.Cancel = True
                End If
                Return
            End If

        End If
    End Sub

    Private Sub LabelControl1_HyperlinkClick(sender As Object, e As DevExpress.Utils.HyperlinkClickEventArgs) Handles lblActivationInfo.HyperlinkClick
        Try
            ' The link whose text is "here" is copied to the clipboard rather than opened, and the
            ' user is told to paste it into a browser. Any other link is opened through the shell.
            ' Failures go to the application exception handler.
            If e.Text = "here" Then
                ClipboardThreadSafe.SetText(e.Link)
                CommonServiceProviders.MessageBox.ShowInfo(String.Format("The URL '{0}' is copied to the clipboard. Please enter this URL in your browser to request a free trial key.", e.Link), "")
            Else
                AlreLor.Utilities.ShellHelpers.Open(e.Link)
            End If
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub lblPurchadingInfo_HyperlinkClick(sender As Object, e As DevExpress.Utils.HyperlinkClickEventArgs) Handles lblPurchasingInfo.HyperlinkClick
        Try
            ' Purchasing links are opened through the shell, and any failure is routed to the
            ' exception handler.
            AlreLor.Utilities.ShellHelpers.Open(e.Link)
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub WizardControl1_FinishClick(sender As Object, e As ComponentModel.CancelEventArgs) Handles WizardControl1.FinishClick
        Try
            ' IsActivated is written before registration, so it stays set even when registration
            ' fails and the finish is cancelled.
            GlobalProperties.Configuration.SetConfig("IsActivated", True.ToString)

            ' If both boxes are checked, government or education use takes precedence over
            ' personal use. A False return from RegisterApplication cancels the finish and keeps
            ' the wizard open.
            If chkUseGovOrEdu.Checked Then
                If Not ServiceProviders.Instance.GetProvider(Of ILicenseHelpersService).RegisterApplication("12345", "644-966-222", "free4edu", "") Then
                    e.Cancel = True
                End If
            ElseIf chkUsePerosnal.Checked Then
                If Not ServiceProviders.Instance.GetProvider(Of ILicenseHelpersService).RegisterApplication("12345", "644-966-222", "free4personal", "") Then
                    e.Cancel = True
                End If
            End If


        Catch ex As Exception
            ' Any exception also cancels the finish before it is passed to the handler.
            e.Cancel = True
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub
End Class
