Imports System.Diagnostics.CodeAnalysis

Namespace Services.RunningApplication
Public Interface IMarketingHelperService


    ''' <summary>
    ''' The enum mixes link kinds with text kinds such as Slogan and Description; GetUrl and GetText
    ''' take the same enum. No member is 0.
    ''' </summary>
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
        Purchase = 14
        BUY = 15
        BuyNow = 16
        TweetAboutApp = 17
        TweetFollowUs = 18
        ActivateProduct = 19
        StoreStandardSlogan = 20
        ApplicationSlogan = 21
        AppDescription = 22
        DescriptionLong1 = 23
        WebSite = 24
        CompanySite = 25
        AlreLorHomePage = 26
        OfficialWebsiteHomePage = 27
        KnowledgeBase = 28
        FacebookShare = 29
        LinkedInShare = 30
    End Enum

    Function GetUrl(ByVal helperType As MarketingHelperType) As String
    Function GetText(ByVal helperType As MarketingHelperType) As String


End Interface
End Namespace
