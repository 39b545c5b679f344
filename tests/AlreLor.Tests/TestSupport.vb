' Shared helpers for the test assemblies. SetUpServices resets the global service providers to a
' known app context with recording message boxes, NewTempFolder gives each caller its own folder,
' and RepoRoot locates the repository from the test binaries. Parallel test runs are turned off
' because the tests change process-wide state such as CommonServiceProviders, PATH and environment
' variables.
Imports AlreLor.Services.RunningApplication
Imports AlreLor.Services.UI

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Message boxes that record what would be shown.
''' </summary>
Public Class RecordingMessageBoxes
    Inherits MessageBoxesBase

    Public ReadOnly Shown As New List(Of String)

    Public Overrides Function Show(Message As String, Caption As String, Buttons As MessageBoxButtonsEx, Icon As MessageBoxIconEx) As DialogResultEx
        ' Records the icon and message joined by "|" and always answers OK, so no dialog ever
        ' waits for a user.
        Shown.Add($"{Icon}|{Message}")
        Return DialogResultEx.OK
    End Function
End Class

Public Module TestSupport
    Public Function NewTempFolder() As String
        ' The GUID in "N" format keeps folders from separate tests and runs apart; nothing here
        ' deletes them.
        Dim d = Path.Combine(Path.GetTempPath(), "alrelor-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Public Function RepoRoot() As String
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the test binaries' folder to the first folder that holds the solution
        ' file, and returns Nothing if no ancestor has it.
        While d IsNot Nothing AndAlso Not File.Exists(Path.Combine(d.FullName, "EventLogObserver.sln"))
            d = d.Parent
        End While
        Return d?.FullName
    End Function

    ''' <summary>
    ''' Registers a plain application context and recording message boxes.
    ''' </summary>
    Public Function SetUpServices() As RecordingMessageBoxes
        CommonServiceProviders.AppContext = New GenericAppContextBase("AlreLor Tests", 1, 2, 3)
        Dim mb As New RecordingMessageBoxes() With {.LogMessages = False}
        CommonServiceProviders.MessageBox = mb
        CommonServiceProviders.Logger = New AlreLor.Services.Logging.TraceLogger()
        CommonServiceProviders.ExceptionHandler = New ExceptionHandlersWithMsgBoxes()
        Return mb
    End Function
End Module
