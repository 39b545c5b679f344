Namespace Services.RunningApplication
''' <summary>
''' First-run dates kept in the application state (IApplicationState) under one key per level:
''' any version, the major version and the full version. A level seen for the first time gets
''' the current time and counts as a first run for this process. Without a registered state
''' service the dates are those of this process.
''' </summary>
Public Class DatesFirstRun
    Implements IDatesFirstRun

    Private ReadOnly m_AppContext As IAppContext
    Private m_Loaded As Boolean = False
    Private m_DateFirstRun, m_DateMajor, m_DateVersion As DateTime
    Private m_IsFirst, m_IsFirstMajor, m_IsFirstVersion As Boolean

    Public Sub New(appContext As IAppContext)
        m_AppContext = appContext
    End Sub

    Private Sub Load()
        If m_Loaded Then Return
        SyncLock Me
            If m_Loaded Then Return
            Dim state = ServiceProviders.Instance.GetProviderOrNull(Of IApplicationState)()
            Dim prefix = "DateFirstRun"
            m_DateFirstRun = ReadOrSet(state, prefix, m_IsFirst)
            m_DateMajor = ReadOrSet(state, $"{prefix}_{m_AppContext?.ApplicationVersionMajor}", m_IsFirstMajor)
            m_DateVersion = ReadOrSet(state, $"{prefix}_{m_AppContext?.ApplicationVersion}", m_IsFirstVersion)
            m_Loaded = True
        End SyncLock
    End Sub

    Private Shared Function ReadOrSet(state As IApplicationState, key As String, ByRef isFirst As Boolean) As DateTime
        Dim stored As String = Nothing
        If state IsNot Nothing Then stored = TryCast(state.GetValue(key), String)
        Dim d As DateTime
        If Not String.IsNullOrEmpty(stored) AndAlso DateTime.TryParse(stored, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, d) Then
            isFirst = False
            Return d
        End If
        d = DateTime.Now
        isFirst = True
        state?.SetValue(key, d.ToString("o", Globalization.CultureInfo.InvariantCulture))
        Return d
    End Function

    Public ReadOnly Property DateFirstRun As DateTime Implements IDatesFirstRun.DateFirstRun
        Get
            Load()
            Return m_DateFirstRun
        End Get
    End Property

    Public ReadOnly Property DateFirstRunLastMajorVersion As DateTime Implements IDatesFirstRun.DateFirstRunLastMajorVersion
        Get
            Load()
            Return m_DateMajor
        End Get
    End Property

    Public ReadOnly Property DateFirstRunLastVersion As DateTime Implements IDatesFirstRun.DateFirstRunLastVersion
        Get
            Load()
            Return m_DateVersion
        End Get
    End Property

    Public ReadOnly Property IsFirstRun As Boolean Implements IDatesFirstRun.IsFirstRun
        Get
            Load()
            Return m_IsFirst
        End Get
    End Property

    Public ReadOnly Property IsFirstRunLatestVersion As Boolean Implements IDatesFirstRun.IsFirstRunLatestVersion
        Get
            Load()
            Return m_IsFirstVersion
        End Get
    End Property

    Public ReadOnly Property IsFirstRunMajorVersion As Boolean Implements IDatesFirstRun.IsFirstRunMajorVersion
        Get
            Load()
            Return m_IsFirstMajor
        End Get
    End Property
End Class

''' <summary>
''' Context extensions over the registered services: licence and marketing come from
''' ServiceProviders, the context from CommonServiceProviders. The trial runs TrialPeriod days from
''' the first run of the current major version and ends only by registration.
''' </summary>
Public Class AppContextExBase
    Implements IAppContextEx

    Private m_DatesFirstRun As IDatesFirstRun

    Public Sub New()
    End Sub

    Public Overridable ReadOnly Property AppContext As IAppContext Implements IAppContextEx.AppContext
        Get
            Return CommonServiceProviders.AppContext
        End Get
    End Property

    Public Overridable ReadOnly Property DateFirstRun As IDatesFirstRun Implements IAppContextEx.DateFirstRun
        Get
            If m_DatesFirstRun Is Nothing Then m_DatesFirstRun = New DatesFirstRun(AppContext)
            Return m_DatesFirstRun
        End Get
    End Property

    Public Overridable ReadOnly Property License As ILicenseHelpersService Implements IAppContextEx.License
        Get
            Return ServiceProviders.Instance.GetProviderOrNull(Of ILicenseHelpersService)()
        End Get
    End Property

    Public Overridable ReadOnly Property Marketing As IMarketingHelperService Implements IAppContextEx.Marketing
        Get
            Return ServiceProviders.Instance.GetProviderOrNull(Of IMarketingHelperService)()
        End Get
    End Property

    Public Property TrialPeriod As Integer = 30 Implements IAppContextEx.TrialPeriod

    Public Overridable ReadOnly Property IsTrialExpired As Boolean Implements IAppContextEx.IsTrialExpired
        Get
            If License?.IsRegisteredProduct Then Return False
            Return DateTime.Now > DateFirstRun.DateFirstRunLastMajorVersion.AddDays(TrialPeriod)
        End Get
    End Property

    ''' <summary>
    ''' Read from the configuration key EulaIsAccepted_&lt;name and version&gt;; hosts that ask the
    ''' user override it.
    ''' </summary>
    Public Overridable ReadOnly Property IsEulaAccepted As Boolean Implements IAppContextEx.IsEulaAccepted
        Get
            Dim s = CommonServiceProviders.Configuration?.GetConfig($"EulaIsAccepted_{AppContext?.ApplicationNameAndVersion}")?.ToString()
            Dim b As Boolean
            Return Boolean.TryParse(s, b) AndAlso b
        End Get
    End Property

    ''' <summary>
    ''' A copy registered for that edition (other than a trial edition) never expires; otherwise
    ''' the trial period decides.
    ''' </summary>
    Public Overridable Function IsTrialTypeExpired(edition As ILicenseHelpersService.LicenseTypeEnum) As Boolean Implements IAppContextEx.IsTrialTypeExpired
        Dim lic = License
        If lic IsNot Nothing AndAlso lic.IsRegisteredProduct AndAlso lic.LicenseType = edition AndAlso
           edition <> ILicenseHelpersService.LicenseTypeEnum.Trial AndAlso edition <> ILicenseHelpersService.LicenseTypeEnum.StandardTrial Then
            Return False
        End If
        Return DateTime.Now > DateFirstRun.DateFirstRunLastMajorVersion.AddDays(TrialPeriod)
    End Function
End Class
End Namespace
