' Supplies marketing text and links for the running application, and picks a discount level for
' the purchase link. The links cover buying, sharing, following, support and email. CurrentDiscoun
' chooses the discount once per process and caches it in a shared field. GetDiscountLink appends
' that discount to the buy URL obtained through the application's marketing extension. GetUrl and
' GetText call each other: the tweet and share links embed text from GetText, and the tweet text
' embeds the product URL from GetUrl.
Imports AlreLor.Services.RunningApplication

Namespace Services.RunningApplication
	Public Class MarketingHelpersServiceBase
		Implements IMarketingHelperService

		''' <summary>
		''' The cache is shared by all instances. Unknown means no discount has been chosen yet, so
		''' the next read of CurrentDiscoun draws one.
		''' </summary>
		Private Shared m_DiscounType As DiscounTypeEnum = DiscounTypeEnum.Unknown

		''' <summary>
		''' Each value except Unknown equals its percentage. Unknown is -1, a sentinel kept apart
		''' from the real levels.
		''' </summary>
		Public Enum DiscounTypeEnum
			Unknown = -1
			Percent0 = 0
			Percent10 = 10
			Percent15 = 15
			Percent20 = 20
			Percent25 = 25
			Percent50 = 50
		End Enum

		Public Shared Function GetDiscountLink(dt As DiscounTypeEnum) As String
			Dim url As String = CommonServiceProviders.AppContext.Extensions.Marketing.GetUrl(IMarketingHelperService.MarketingHelperType.BuyUrl)
			If (dt = DiscounTypeEnum.Unknown) Then
				Return url
			Else
				' The member name is lowercased. For example, Percent20 appends
				' "&discount=percent20", and Unknown leaves the URL unchanged.
				Return url & String.Format("&discount={0}", dt.ToString("G").ToLower)
			End If
		End Function

		Public Shared Property CurrentDiscoun As DiscounTypeEnum
			Get
				'Generate very random discount so use can not guess it
				Dim rand As Integer = CommonServiceProviders.RandomNumberGeneretor.Next
				If (m_DiscounType = DiscounTypeEnum.Unknown) Then
					m_DiscounType = DiscounTypeEnum.Percent0
					' First runs always get 20%.
					If (CommonServiceProviders.AppContext.Extensions.DateFirstRun.IsFirstRun) Then
						m_DiscounType = DiscounTypeEnum.Percent20
					ElseIf (rand Mod 100 = 1) Then
						m_DiscounType = DiscounTypeEnum.Percent50
					ElseIf (rand Mod 60 = 1) Then
						m_DiscounType = DiscounTypeEnum.Percent25
					ElseIf (rand Mod 40 = 1) Then
						m_DiscounType = DiscounTypeEnum.Percent20
					ElseIf (rand Mod 20 = 1) Then
						m_DiscounType = DiscounTypeEnum.Percent15
					ElseIf (rand Mod 10 = 1) Then
						m_DiscounType = DiscounTypeEnum.Percent10
					Else
						m_DiscounType = DiscounTypeEnum.Percent0
					End If
				End If
				Return m_DiscounType
			End Get
			Set(value As DiscounTypeEnum)
				' Setting Unknown here makes the next read draw a fresh discount.
				m_DiscounType = value
			End Set
		End Property

		''' <summary>
		''' Types not listed below return an empty string.
		''' </summary>
		Public Overridable Function GetText(urlType As IMarketingHelperService.MarketingHelperType) As String Implements IMarketingHelperService.GetText
			Dim url As String = String.Empty
			Select Case urlType
				Case IMarketingHelperService.MarketingHelperType.ShareOnLinkedIn, IMarketingHelperService.MarketingHelperType.ShareOnEmail
					' LinkedIn and email sharing use the same paragraph, prefixed with the
					' application name.
					url = CommonServiceProviders.AppContext.ApplicationName & " (www.brightway.example). It’s probably hard for non-developers to appreciate just how much work goes into even a modest set of improvements. Software is hard work. And the hard work isn’t all in the functionality, but in the fine-tuning. Carpenters knows that the amount of time spent polishing and sanding often far surpass the time spent crudely cutting out the shape of a wood. So let’s give Brightway Software (https://www.brightway.example) a big hand by downloading, trying, sharing out or even buying their latest masterpieces."
				Case IMarketingHelperService.MarketingHelperType.TweetAbout
					url = "Yes, I'm using " & CommonServiceProviders.AppContext.ApplicationName & ", a great tool from @brightwaysoft. Follow this link for more info " & GetUrl(IMarketingHelperService.MarketingHelperType.ProductURL) & " Check the site for other useful SQL data tools. Feel free to RT if you like it."
				Case IMarketingHelperService.MarketingHelperType.Slogan
					url = "Designed for Productivity, Delivering Results."
				Case IMarketingHelperService.MarketingHelperType.Description
					url = "A versatile software tool for enhanced efficiency."

			End Select
			Return url
		End Function


		'Base method that supplies the link as string object
		Public Overridable Function GetUrl(urlType As IMarketingHelperService.MarketingHelperType) As String Implements IMarketingHelperService.GetUrl
			Dim url As String = String.Empty
			Select Case urlType
				Case IMarketingHelperService.MarketingHelperType.BuyUrl
					' Beta testers get the product page instead of the purchase page. If
					' AppContext, Extensions or License is Nothing, the comparison yields Nothing,
					' which If treats as False, so the purchase URL is used.
					If (CommonServiceProviders.AppContext?.Extensions?.License?.LicenseType = ILicenseHelpersService.LicenseTypeEnum.BetaTester) Then
						Return GetUrl(IMarketingHelperService.MarketingHelperType.ProductURL)
					End If
					url = "https://www.brightway.example/buyproduct.aspx?product=" & CommonServiceProviders.AppContext.ApplicationCodeName
				Case IMarketingHelperService.MarketingHelperType.ProductURL
					url = "https://www.brightway.example/"

				Case IMarketingHelperService.MarketingHelperType.TweetAbout
					' EscapeUriString leaves "#" unescaped. Replacing it with "%23" keeps hashtags
					' in the tweet text from being read as a URL fragment.
					url = "https://twitter.com/intent/tweet?text=" & System.Uri.EscapeUriString(GetText(IMarketingHelperService.MarketingHelperType.TweetAbout)).Replace("#", "%23")

				Case IMarketingHelperService.MarketingHelperType.FollowUsOnTwitter
					url = "https://twitter.com/brightwaysoft"

				Case IMarketingHelperService.MarketingHelperType.ShareOnFacebook
					url = "https://www.facebook.com/sharer/sharer.php?u=" & System.Uri.EscapeUriString(GetUrl(IMarketingHelperService.MarketingHelperType.ProductURL) & "/?src=shr_fb")

				Case IMarketingHelperService.MarketingHelperType.ShareOnLinkedIn
					' The url, title and summary parameters are each escaped on their own. The
					' summary adds hashtags and the product link, tagged with a LinkedIn source
					' marker.
					url = "https://www.linkedin.com/shareArticle?mini=true&url=" & System.Uri.EscapeUriString(GetUrl(IMarketingHelperService.MarketingHelperType.ProductURL) & "/?src=shr_lin") _
																				& "&title=" & System.Uri.EscapeUriString("Take a look at this awesome " + CommonServiceProviders.AppContext.ApplicationName) _
																				& "&summary=" & System.Uri.EscapeUriString(GetText(IMarketingHelperService.MarketingHelperType.ShareOnLinkedIn) & " #logparser #dashboard #report #SQL #data #dataanalysis #devops #logmanagement " & GetUrl(IMarketingHelperService.MarketingHelperType.ProductURL) & ("?src=shr_lin"))

				Case IMarketingHelperService.MarketingHelperType.LikeOurFacebookPage
					url = "https://www.facebook.com/pages/Brightway-Software/100000000000001"
				Case IMarketingHelperService.MarketingHelperType.AlreLorWebSite
					url = "https://www.brightway.example/default.aspx?src=inappclick&app=" & System.Uri.EscapeUriString(CommonServiceProviders.AppContext.ApplicationCodeName)
				Case IMarketingHelperService.MarketingHelperType.AlreLorSupportPortal
					url = "https://support.brightway.example/"
				Case IMarketingHelperService.MarketingHelperType.SendUsEmail
					' The subject and body are escaped separately, so the newlines in the body
					' survive as escaped characters in the mailto link.
					url = String.Format("mailto:support@brightway.example?subject={0}&body={1}", System.Uri.EscapeUriString("I like " & CommonServiceProviders.AppContext.ApplicationName & " – thank you for making it!"), System.Uri.EscapeUriString("Hi " & CommonServiceProviders.AppContext.ApplicationName & " Team!" & vbNewLine & vbNewLine & "Bravo on such an awesome product!" + vbNewLine + vbNewLine & "I just want to say that... "))
				Case IMarketingHelperService.MarketingHelperType.ShareOnEmail
					url = String.Format("mailto:?subject={0}&body={1}", System.Uri.EscapeUriString("Check this awesome software - " + CommonServiceProviders.AppContext.ApplicationName), System.Uri.EscapeUriString("Hi " & vbNewLine & vbNewLine & GetText(IMarketingHelperService.MarketingHelperType.ShareOnLinkedIn) & vbNewLine & vbNewLine & " Here is the link: " & GetUrl(IMarketingHelperService.MarketingHelperType.ProductURL)))
				Case Else

					' An unknown type throws only under a debugger. Otherwise the site root is
					' returned.
					If (System.Diagnostics.Debugger.IsAttached) Then
						Throw New Exception("Unknown URL type: " & urlType.ToString)
					End If
					url = "https://www.brightway.example"
			End Select
			Return url
		End Function

	End Class
End Namespace
