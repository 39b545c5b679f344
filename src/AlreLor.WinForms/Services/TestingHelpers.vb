' Sets up the application's shared services for tests around a fixed application context.
' SetTestServices assigns the test context first and builds the configuration service from its
' name. It then chains console and, under a debugger, Trace loggers behind one wrapper. Last come
' the message box, exception handler, application state, image and DevExpress dialog services.
' TestAppContext answers name, version and DebugMode queries, while its command-line,
' documents-folder and extension members throw, so a test that touches them fails at once.
Imports DevExpress.Images
Imports DevExpress.Office.Drawing
Imports DevExpress.Utils.MVVM
Imports DevExpress.XtraBars.Docking2010
Imports AlreLor.Services.RunningApplication
Imports AlreLor.Services.UI

Namespace Services

''' <summary>
''' Wires the common services to fixed test values.
''' </summary>
Public Class TestingHelpers

    ''' <summary>
    ''' Name and version are constants. CommandLine, UserDocsFolder and Extensions throw on any read
    ''' or write, and DebugMode is always True and cannot be set.
    ''' </summary>
    Public Class TestAppContext
        Implements AlreLor.Services.RunningApplication.IAppContext


        Public ReadOnly Property ApplicationCodeName As String Implements IAppContext.ApplicationCodeName
            Get
                Return "TESTAPPCODE"
            End Get
        End Property

        Public ReadOnly Property ApplicationName As String Implements IAppContext.ApplicationName
            Get
                Return "TEST Application Name"
            End Get
        End Property

        Public ReadOnly Property ApplicationNameAndVersion As String Implements IAppContext.ApplicationNameAndVersion
            Get
                ' Built from the other properties, so it changes only when ApplicationName or one
                ' of the three version parts changes.
                Return ApplicationName & " " & ApplicationVersion
            End Get
        End Property

        Public ReadOnly Property ApplicationVersion As String Implements IAppContext.ApplicationVersion
            Get
                ' Gives "1.2.3", so ApplicationNameAndVersion is "TEST Application Name 1.2.3" and
                ' ApplicationVersionShort is "1.2".
                Return ApplicationVersionMajor & "." & ApplicationVersionMinor & "." & ApplicationVersionPatch

            End Get
        End Property

        Public ReadOnly Property ApplicationVersionMajor As Integer Implements IAppContext.ApplicationVersionMajor
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property ApplicationVersionMinor As Integer Implements IAppContext.ApplicationVersionMinor
            Get
                Return 2
            End Get
        End Property

        Public ReadOnly Property ApplicationVersionPatch As Integer Implements IAppContext.ApplicationVersionPatch
            Get
                Return 3
            End Get
        End Property


        Public ReadOnly Property ApplicationVersionShort As String Implements IAppContext.ApplicationVersionShort
            Get
                Return ApplicationVersionMajor & "." & ApplicationVersionMinor

            End Get
        End Property

        Public Property CommandLine As AlreLor.RunningApplication.CommandLineArguments Implements IAppContext.CommandLine
            Get
                Throw New NotImplementedException
            End Get
            Set(value As AlreLor.RunningApplication.CommandLineArguments)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property DebugMode As Boolean Implements IAppContext.DebugMode
            Get
                Return True
            End Get
            Set(value As Boolean)
                Throw New NotImplementedException
            End Set
        End Property


        Public Property UserDocsFolder As String Implements IAppContext.UserDocsFolder
            Get
                Throw New NotImplementedException
            End Get
            Set(value As String)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property Extensions As IAppContextEx Implements IAppContext.Extensions
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As IAppContextEx)
                Throw New NotImplementedException()
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Each call builds new instances and overwrites every registration it makes, so repeated calls
    ''' replace earlier services instead of adding to them. Code that reads these providers should
    ''' run after this method.
    ''' </summary>
    Public Shared Sub SetTestServices()


        ' This must come first, because the configuration service below is built from
        ' AppContext.ApplicationName.
        CommonServiceProviders.AppContext = New TestAppContext()
        ' With the test context, the configuration service is created for the name "TEST
        ' Application Name".
        Dim cs = New AlreLor.Services.RunningApplication.ConfigurationManagerService(CommonServiceProviders.AppContext.ApplicationName)
        ' The "dev" environment is chosen only while a debugger is attached.
        If Debugger.IsAttached Then
            cs.Environment = "dev"
        End If
        CommonServiceProviders.Configuration = cs

        Dim consoleLogger = New AlreLor.Services.Logging.ConsoleLogger()

        Dim multilogger = New AlreLor.Services.Logging.MultiLogger()

        ' The console logger is added before the debugger check, so it is the first entry in the
        ' multilogger in every case.
        multilogger.AddLogger(consoleLogger)

        If Debugger.IsAttached Then

            multilogger.AddLogger(New AlreLor.Services.Logging.TraceLogger())

        End If
        ' Console output is always logged and Trace output only under a debugger, both reached
        ' through this single wrapper.
        CommonServiceProviders.Logger = New AlreLor.Services.Logging.ThreadSafeLogger(multilogger)
        CommonServiceProviders.MessageBox = New XtraMessageBoxService()

        CommonServiceProviders.ExceptionHandler = New AlreLor.Services.RunningApplication.ExceptionHandlersWithMsgBoxes()

        ' The state store takes its name from GlobalProperties.AppContext, not from the
        ' CommonServiceProviders.AppContext assigned at the top of this method.
        AlreLor.ServiceProviders.Instance.SetProvider(Of IApplicationState)(New SimpleApplicationPersistentState(GlobalProperties.AppContext.ApplicationName))
        'gui specific settings
        ServiceProviders.Instance.SetProvider(Of IGlobalImagesCollectionService)(New DxGlobalImageCollectionService())

        ' Register standard DevExpress MessageBox, Dialogs, Dialog builder
        MVVMContext.RegisterXtraMessageBoxService()
        ' These MVVMContext registrations make the folder browser, open file, save file and dialog
        ' services resolved through MVVMContext use the skinnable DevExpress versions.
        MVVMContext.RegisterCompactSkinnableFolderBrowserDialogService()
        MVVMContext.RegisterSkinnableOpenFileDialogService()
        MVVMContext.RegisterSkinnableSaveFileDialogService()
        MVVMContext.RegisterXtraDialogService()

    End Sub

End Class


End Namespace
