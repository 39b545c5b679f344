' Gives module-wide shortcuts to application services. Each property resolves its service on every
' access, from ServiceProviders.Instance, CommonServiceProviders or WinForms.GlobalProperties, and
' none of them caches the result. A read therefore always returns whatever provider is registered
' at that moment.
Imports AlreLor.Services.UI
Imports AlreLor.Services.RunningApplication
Imports AlreLor.WinForms.Services

Module GlobalAppProperties

    ''' <summary>
    ''' The provider registered as IApplicationFormsService is converted to MyAppFormsService here.
    ''' If a different implementation is registered, this conversion fails at run time.
    ''' </summary>
    Public ReadOnly Property MyAppForms As MyAppFormsService
        Get
            Return ServiceProviders.Instance.GetProvider(Of IApplicationFormsService)
        End Get
    End Property

    Public ReadOnly Property MainForm As frmMain
        Get
            Return ServiceProviders.Instance.GetProvider(Of IApplicationFormsService).MainForm
        End Get
    End Property

    Public ReadOnly Property MessageBoxes As IMessageBoxes
        Get
            Return ServiceProviders.Instance.GetProvider(Of IMessageBoxes)
        End Get
    End Property

    Public ReadOnly Property Logger As AlreLor.Services.ILogger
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
            Return ServiceProviders.Instance.GetProvider(Of IMarketingHelperService)
        End Get
    End Property

    ''' <summary>
    ''' Unlike MyAppForms, this reads through WinForms.GlobalProperties rather than
    ''' ServiceProviders.Instance, and it returns the interface without any conversion.
    ''' </summary>
    Public ReadOnly Property AppForms As IApplicationFormsService
        Get
            Return WinForms.GlobalProperties.AppForms
        End Get
    End Property

    Public ReadOnly Property GlobalImages As IGlobalImagesCollectionService
        Get
            Return WinForms.GlobalProperties.GlobalImages
        End Get
    End Property
End Module
