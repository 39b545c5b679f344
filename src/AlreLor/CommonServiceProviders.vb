Imports AlreLor.Services
Imports AlreLor.Services.RunningApplication
Imports AlreLor.Services.UI

''' <summary>
''' The services every part reaches by name. Each member reads and writes the shared
''' ServiceProviders registry, so GetProvider(Of T) and these members see the same object.
''' </summary>
Public Module CommonServiceProviders

    Public Property AppContext As IAppContext
        Get
            Return ServiceProviders.Instance.GetProviderOrNull(Of IAppContext)()
        End Get
        Set(value As IAppContext)
            ServiceProviders.Instance.SetProvider(Of IAppContext)(value)
        End Set
    End Property

    ''' <summary>
    ''' Until a logger is set, messages go to a TraceLogger.
    ''' </summary>
    Public Property Logger As ILogger
        Get
            Return ServiceProviders.Instance.GetOrCreateDefault(Of ILogger, Logging.TraceLogger)()
        End Get
        Set(value As ILogger)
            ServiceProviders.Instance.SetProvider(Of ILogger)(value)
        End Set
    End Property

    Public Property ExceptionHandler As IExceptionHandlers
        Get
            Return ServiceProviders.Instance.GetProviderOrNull(Of IExceptionHandlers)()
        End Get
        Set(value As IExceptionHandlers)
            ServiceProviders.Instance.SetProvider(Of IExceptionHandlers)(value)
        End Set
    End Property

    Public Property MessageBox As IMessageBoxes
        Get
            Return ServiceProviders.Instance.GetProviderOrNull(Of IMessageBoxes)()
        End Get
        Set(value As IMessageBoxes)
            ServiceProviders.Instance.SetProvider(Of IMessageBoxes)(value)
        End Set
    End Property

    Public Property Configuration As IConfigurationProvider
        Get
            Return ServiceProviders.Instance.GetProviderOrNull(Of IConfigurationProvider)()
        End Get
        Set(value As IConfigurationProvider)
            ServiceProviders.Instance.SetProvider(Of IConfigurationProvider)(value)
        End Set
    End Property

    Public ReadOnly Property ApplicationState As IApplicationState
        Get
            Return ServiceProviders.Instance.GetProvider(Of IApplicationState)()
        End Get
    End Property

    Public ReadOnly Property CommonDialogs As ICommonDialogsService
        Get
            Return ServiceProviders.Instance.GetProvider(Of ICommonDialogsService)()
        End Get
    End Property

    ''' <summary>
    ''' Until one is set, a generator over System.Random is used.
    ''' </summary>
    Public ReadOnly Property RandomNumberGeneretor As IRandomNumberGenerator
        Get
            Return ServiceProviders.Instance.GetOrCreateDefault(Of IRandomNumberGenerator, RandomNumberGenerator)()
        End Get
    End Property

End Module

''' <summary>
''' Calls go to the shared logger of CommonServiceProviders.
''' </summary>
Public Class LogHelper
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Log As ILogger
        Get
            Return CommonServiceProviders.Logger
        End Get
    End Property
End Class
