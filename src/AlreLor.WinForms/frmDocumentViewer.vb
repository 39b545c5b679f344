''' <summary>
''' Shows a read-only rich-text document after swapping placeholder tokens for live application
''' values. Text enters through the RtfText setter, either directly or through LoadDocument, which
''' loads a stream and then pushes the result back through that setter. Hyperlink clicks are
''' intercepted: one special URI loads an embedded resource into the same control, and every other
''' URI is opened through the shell.
''' </summary>
Public Class frmDocumentViewer
    Private Sub UltraButton1_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' The getter returns the control's current RTF, so reading it after a set yields the
    ''' substituted text, not the value that was passed in.
    ''' </summary>
    Public Property RtfText As String
        Get
            Return RichEditControl1.RtfText
        End Get
        Set(value As String)
            ' Version, year and application-name tokens are always replaced, and the year is taken
            ' at the moment of setting. A Nothing value throws at the first Replace.
            Dim rtfStr As String = value _
                .Replace("vMaj.Min.Patch", AppContext.ApplicationVersion) _
                .Replace("Y.E.A.R.", DateTime.Today.Year.ToString()) _
                .Replace("App.Name", AppContext.ApplicationName)

            ' When no marketing extension is present, the null-conditional chain skips every link,
            ' slogan and description substitution, and those tokens stay in the text as written.
            If AppContext?.Extensions?.Marketing IsNot Nothing Then
                rtfStr = rtfStr.Replace("https://AppUrl.com", AppContext.Extensions.Marketing.GetUrl(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.OfficialWebsiteHomePage))
                rtfStr = rtfStr.Replace("https://AppUrl.FollowUsOnTwitter.com", AppContext.Extensions.Marketing.GetUrl(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.FollowUsOnTwitter))
                rtfStr = rtfStr.Replace("https://AppUrl.LikeOurFacebookPage.com", AppContext.Extensions.Marketing.GetUrl(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.LikeOurFacebookPage))
                rtfStr = rtfStr.Replace("https://AppUrl.AlreLorWebSite.com", AppContext.Extensions.Marketing.GetUrl(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.AlreLorHomePage))
                rtfStr = rtfStr.Replace("https://AppUrl.ShareOnFacebook.com", AppContext.Extensions.Marketing.GetUrl(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.ShareOnFacebook))
                rtfStr = rtfStr.Replace("https://AppUrl.TweetAbout.com", AppContext.Extensions.Marketing.GetUrl(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.TweetAbout))
                rtfStr = rtfStr.Replace("https://AppUrl.ShareOnLinkedIn.com", AppContext.Extensions.Marketing.GetUrl(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.ShareOnLinkedIn))
                rtfStr = rtfStr.Replace("https://AppUrl.BuyUrl.com", AppContext.Extensions.Marketing.GetUrl(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.BuyUrl))
                rtfStr = rtfStr.Replace("App.Slogan", AppContext.Extensions.Marketing.GetText(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.Slogan))
                rtfStr = rtfStr.Replace("App.Description", AppContext.Extensions.Marketing.GetText(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.Description))
            End If

            RichEditControl1.RtfText = rtfStr
        End Set
    End Property

    ''' <summary>
    ''' Reassigning RtfText after loading is what runs the placeholder substitution on the loaded
    ''' document.
    ''' </summary>
    Sub LoadDocument(strm As IO.Stream)
        RichEditControl1.LoadDocument(strm)
        RtfText = RichEditControl1.RtfText
    End Sub

    Private Sub frm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Set on Load so the viewer cannot be edited.
        RichEditControl1.ReadOnly = True
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub RichEditControl1_HyperlinkClick(sender As Object, e As DevExpress.XtraRichEdit.HyperlinkClickEventArgs) Handles RichEditControl1.HyperlinkClick
        ' Marking the event handled stops the control's own navigation, so every link goes through
        ' the branches below.
        Try
            'Avoid streight navigation, we want to handle it
            e.Handled = True
            ' Verificar el tipo de vínculo y tratarlo de forma especial
            If e.Hyperlink.NavigateUri = "file://open-source-software" Then
                'Load suitable document
                Using openSourceInfo = Helpers.GetCallingAssemblyResourceStream("OpenSourceInfo.rtf")
                    ' This loads straight into the control rather than through LoadDocument, so
                    ' tokens in the embedded document are not substituted. The Using block
                    ' disposes the stream afterwards.
                    RichEditControl1.LoadDocument(openSourceInfo)
                End Using
            Else
                AlreLor.Utilities.ShellHelpers.Open(e.Hyperlink.NavigateUri)
            End If

        Catch ex As Exception
            ' A failure in loading or opening goes to the application's handler instead of
            ' escaping the event.
            ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub
End Class
