' Supplies product-specific marketing text by overriding the base marketing helper service.
' GetText answers the store slogan with a random pick from a fixed list and returns a fixed long
' description. Every other text type, and every URL request, is passed to the base class.
Imports AlreLor.Services.RunningApplication

Public Class MarketingHelperService
    Inherits MarketingHelpersServiceBase

    Private Function GetRandomSlogan() As String
        Dim slogans() As String =
        {
                "An Awesome Solution for Windows Event Log Reading",
                "The Easy Way to Read Windows Event Logs",
                "Explore Windows Event Logs Like Never Before",
                "Find Important Events in Minutes",
                "Browse Event Logs Without Stress",
                "SQL-Powered Windows Event Log Analysis Made Easy",
                "Explore Windows Event Logs with Advanced SQL Queries",
                "The Smarter, SQL-Enabled Event Log Viewer",
                "Quickly Find Key Events with SQL Querying"
        }
        ' The remainder maps the random number onto an index into the nine slogans. For example,
        ' Next() = 20 gives 20 Mod 9 = 2, which selects "Explore Windows Event Logs Like Never
        ' Before".
        Return slogans(CommonServiceProviders.RandomNumberGeneretor.Next() Mod slogans.Length)
    End Function

    Public Overrides Function GetText(urlType As IMarketingHelperService.MarketingHelperType) As String
        Select Case urlType
            Case IMarketingHelperService.MarketingHelperType.StoreStandardSlogan
                Return GetRandomSlogan()
            Case IMarketingHelperService.MarketingHelperType.DescriptionLong1
                Return "Event Log Observer is designed for efficient querying of Microsoft Windows event logs using SQL, enabling easy data extraction and visualization through grids, dashboards and charts. It also excels in parsing varius custom text-based files, including TSV, CSV, and logging frameworks like log4net, Serilog, NLog, and log4j. The tool's integration of regular expressions  makes it highly effective for handling a diverse range of log formats."
            Case Else
                Return MyBase.GetText(urlType)
        End Select
    End Function

    ''' <summary>
    ''' Overridden only to forward the call, so every URL comes from the base class.
    ''' </summary>
    Public Overrides Function GetUrl(urlType As IMarketingHelperService.MarketingHelperType) As String
        Return MyBase.GetUrl(urlType)
    End Function

End Class
