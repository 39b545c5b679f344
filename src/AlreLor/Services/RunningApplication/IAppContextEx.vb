Namespace Services.RunningApplication
Public Interface IAppContextEx

    ReadOnly Property AppContext As IAppContext
    ReadOnly Property DateFirstRun As IDatesFirstRun

    ''' <summary>
    ''' Application licensing
    ''' </summary>
    ReadOnly Property License As ILicenseHelpersService


    ''' <summary>
    ''' Marketing helpers Service
    ''' </summary>
    ReadOnly Property Marketing As IMarketingHelperService

    ''' <summary>
    ''' Trial period in days
    ''' </summary>
    Property TrialPeriod As Integer

    ''' <summary>
    ''' Is Trial period expired
    ''' </summary>
    ReadOnly Property IsTrialExpired As Boolean

    ''' <summary>
    ''' Is EULA accepted
    ''' </summary>
    ReadOnly Property IsEulaAccepted As Boolean

    ''' <summary>
    ''' Checks expiry for one edition, unlike IsTrialExpired, which takes none; TrialPeriod is
    ''' counted in days and can be set.
    ''' </summary>
    Function IsTrialTypeExpired(ByVal edition As ILicenseHelpersService.LicenseTypeEnum) As Boolean


End Interface
End Namespace
