' Exposes application-wide services as read-only module properties, so any code in the project can
' reach them without passing references around. Each getter resolves its service on every read
' rather than caching it. Some forward to CommonServiceProviders, and others look the interface up
' in the ServiceProviders.Instance registry. Because nothing is stored here, the registry and
' CommonServiceProviders must be set up before any of these properties is read. A replaced
' registration is seen on the next read.
Imports AlreLor.Services
Imports AlreLor.Services.RunningApplication
Imports AlreLor.Services.UI
Imports AlreLor.WinForms.Services

Public Module GlobalProperties

#Region "Core Global Properties"
    ''' <summary>
    ''' Global access to the applications context
    ''' </summary>
    ''' <returns>The application context singleton </returns>
    Public ReadOnly Property AppContext As IAppContext
        Get
            Return CommonServiceProviders.AppContext
        End Get
    End Property

    ''' <summary>
    ''' Gets the intance of the applications form manager
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property AppForms As IApplicationFormsService
        Get
            ' This is the only property here that uses GetProviderOrNull; every other
            ' registry-backed property calls GetProvider. GetFormatString in
            ' CommonDevExpressUiDialogs reads MainForm from this service and falls back to
            ' Form.ActiveForm when that returns Nothing.
            Return ServiceProviders.Instance.GetProviderOrNull(Of IApplicationFormsService)()
        End Get
    End Property

    Public ReadOnly Property MessageBoxes As IMessageBoxes
        Get
            Return CommonServiceProviders.MessageBox
        End Get
    End Property

    Public ReadOnly Property Logger As ILogger
        Get
            Return CommonServiceProviders.Logger
        End Get
    End Property

    Public ReadOnly Property AppStateService As IApplicationState
        Get
            Return ServiceProviders.Instance.GetProvider(Of IApplicationState)()
        End Get
    End Property

    Public ReadOnly Property MarketingHelpers As IMarketingHelperService
        Get
            Return ServiceProviders.Instance.GetProvider(Of IMarketingHelperService)()
        End Get
    End Property

#End Region

#Region "Configuration Properties"
    Public ReadOnly Property Configuration As IConfigurationProvider
        Get
            Return CommonServiceProviders.Configuration
        End Get
    End Property

    Public ReadOnly Property GlobalImages As IGlobalImagesCollectionService
        Get
            Return ServiceProviders.Instance.GetProvider(Of IGlobalImagesCollectionService)()
        End Get
    End Property

    Public ReadOnly Property ExceptionHandler As IExceptionHandlers
        Get
            Return CommonServiceProviders.ExceptionHandler
        End Get
    End Property

    Public ReadOnly Property CommonFileDialogs As ICommonDialogsService
        Get
            Return ServiceProviders.Instance.GetProvider(Of ICommonDialogsService)()
        End Get
    End Property
#End Region

End Module
