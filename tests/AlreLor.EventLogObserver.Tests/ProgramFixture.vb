Imports AlreLor.Services.RunningApplication

''' <summary>
''' A fresh settings and documents folder for the program: its settings file (under
''' XDG_DATA_HOME), the accepted EULA of this version (a first start asks for it) and the
''' application and user-documents folders in the temp folder.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "elob-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Folder)
        Dim ctx As New AlreLor.EventLogObserver.MyAppContext()
        Dim opts As New AlreLor.EventLogObserver.ApplicationOptions With {
            .AppDataFolder = Path.Combine(Folder, "AppData"),
            .DefaultUserFilesFolder = Path.Combine(Folder, "Documents")}
        Dim cfg = Settings()
        cfg.SetConfig($"EulaIsAccepted_{ctx.ApplicationNameAndVersion}", "True")
        cfg.SetConfig("ApplicationDefaults", AlreLor.Utilities.SerializationHelpers.DumpObject(opts))
        ' No splash screen for the runs started with arguments.
        cfg.SetConfig("_Preferences", CLng(AlreLor.EventLogObserver.MyAppSettings.PreferencesEnum.FastStart).ToString())
    End Sub

    ''' <summary>The program's settings file, read afresh.</summary>
    Public Function Settings() As ConfigurationManagerService
        Return New ConfigurationManagerService(New AlreLor.EventLogObserver.MyAppContext().ApplicationName)
    End Function

    ''' <summary>Runs the program as a process with the given arguments and waits for it to end.</summary>
    Public Function RunProgram(args As String, timeoutMs As Integer) As Process
        ' The program next to the test assembly (Assembly.Location may be a shadow copy).
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Path.GetFileName(GetType(AlreLor.EventLogObserver.MyAppContext).Assembly.Location))
        Dim onMono = Type.GetType("Mono.Runtime") IsNot Nothing
        Dim psi As New ProcessStartInfo(If(onMono, "mono", exe), If(onMono, $"""{exe}"" {args}", args)) With {
            .UseShellExecute = False, .WorkingDirectory = Path.GetDirectoryName(exe),
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("XDG_DATA_HOME") = Folder
        psi.EnvironmentVariables("HOME") = Folder
        Dim p = Process.Start(psi)
        Dim output = p.StandardOutput.ReadToEndAsync()
        Dim errors = p.StandardError.ReadToEndAsync()
        If Not p.WaitForExit(timeoutMs) Then
            p.Kill()
            Throw New TimeoutException($"The program with '{args}' did not end within {timeoutMs} ms.")
        End If
        LastOutput = output.Result & errors.Result
        Return p
    End Function

    ''' <summary>What the last program run wrote to its standard output and error.</summary>
    Public Property LastOutput As String = ""

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
