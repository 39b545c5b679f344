' Contract that maps a marketing kind either to a URL through GetUrl or to display text through
' GetText, both keyed by the same enum.
Imports System.Diagnostics.CodeAnalysis

Namespace Services.RunningApplication
Public Interface IMarketingHelperService


    Enum MarketingHelperType
        TweetAbout = 1
        ShareOnFacebook = 2
        ShareOnLinkedIn = 3
        LikeOurFacebookPage = 4
        AlreLorWebSite = 5
        AlreLorSupportPortal = 6
        FollowUsOnTwitter = 7
        ShareOnEmail = 8
        SendUsEmail = 9
        BuyUrl = 10
        ProductURL = 11
        Slogan = 12
        Description = 13
        ' Other names the callers use for the same links and texts.
        Purchase = BuyUrl
        BUY = BuyUrl
        BuyNow = BuyUrl
        TweetAboutApp = TweetAbout
        TweetFollowUs = FollowUsOnTwitter
        ApplicationSlogan = Slogan
        AppDescription = Description
        WebSite = ProductURL
        OfficialWebsiteHomePage = ProductURL
        CompanySite = AlreLorWebSite
        AlreLorHomePage = AlreLorWebSite
        KnowledgeBase = AlreLorSupportPortal
        FacebookShare = ShareOnFacebook
        LinkedInShare = ShareOnLinkedIn
        ''' <summary>
        ''' Values from 19 upward are set explicitly and leave gaps: 14 to 18, 21, 22 and 24 to 30
        ''' are unused.
        ''' </summary>
        ActivateProduct = 19
        StoreStandardSlogan = 20
        DescriptionLong1 = 23
        BUY_CONSULTING = 31
    End Enum

    Function GetUrl(ByVal helperType As MarketingHelperType) As String
    Function GetText(ByVal helperType As MarketingHelperType) As String


End Interface
End Namespace
