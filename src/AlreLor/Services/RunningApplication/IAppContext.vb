Imports System.Net.Mail
Imports System.Diagnostics

Namespace Services.RunningApplication
''' <summary>
''' The CommandLine type is written with Global. so it resolves from the root namespace, not against
''' the enclosing AlreLor.Services namespaces. DebugMode, UserDocsFolder and CommandLine can be
''' changed at run time.
''' </summary>
Public Interface IAppContext

    ReadOnly Property ApplicationVersionMajor As Integer

    ReadOnly Property ApplicationVersionMinor As Integer

    ReadOnly Property ApplicationVersionPatch As Integer

   
    ReadOnly Property ApplicationNameAndVersion As String

    ''' <summary>
    ''' Debug Mode
    ''' </summary>
    Property DebugMode As Boolean


    ''' <summary>
    ''' version number of application in string
    ''' </summary>
    ReadOnly Property ApplicationVersion As String

    ReadOnly Property ApplicationVersionShort As String


    ''' <summary>
    ''' Name of the application
    ''' </summary>
    ReadOnly Property ApplicationName As String

    ''' <summary>
    ''' Name of the application
    ''' </summary>
    ReadOnly Property ApplicationCodeName As String

    ''' <summary>
    ''' Gets/sets the user docs folter
    ''' </summary>
    Property UserDocsFolder As String

    ''' <summary>
    ''' Gets/sets the command line arguments
    ''' </summary>
    Property CommandLine As Global.AlreLor.RunningApplication.CommandLineArguments

    Property Extensions As IAppContextEx

End Interface
End Namespace
