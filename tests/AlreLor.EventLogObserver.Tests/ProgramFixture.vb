Imports System.Threading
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

''' <summary>The program started in this process (Main on its own UI thread) and the windows it shows.</summary>
Public Module ProgramUi

    ''' <summary>Closes the main window once the messages queued before have run, and waits for Main to end.</summary>
    Public Function CloseMain(frm As AlreLor.EventLogObserver.frmMain, ui As Thread) As Boolean
        Thread.Sleep(1000)
        frm.Invoke(New Action(AddressOf Application.DoEvents))
        frm.BeginInvoke(New Action(AddressOf frm.Close))
        Return ui.Join(30000)
    End Function

    Public Function StartMain(arg As String) As Thread
        Dim mainMethod = GetType(AlreLor.EventLogObserver.MyAppContext).Assembly.GetType("AlreLor.EventLogObserver.Main").GetMethod("Main")
        Dim ui As New Thread(Sub() mainMethod.Invoke(Nothing, New Object() {New String() {arg}})) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Return ui
    End Function

    ''' <summary>
    ''' The first shown form of type T (that matches, when a test is given), waited for until Invoke
    ''' marshals to its thread: Mono notes that thread only after the handle's creation has run, and
    ''' until then Invoke runs on the calling thread.
    ''' </summary>
    Public Function WaitForForm(Of T As Form)(seconds As Integer, Optional test As Func(Of T, Boolean) = Nothing) As T
        Dim sw = Stopwatch.StartNew()
        Do
            Try
                Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.IsHandleCreated AndAlso x.Visible AndAlso x.InvokeRequired AndAlso (test Is Nothing OrElse test(x)))
                If f IsNot Nothing Then Return f
            Catch ex As InvalidOperationException
                ' The UI thread changed the open forms while they were read.
            End Try
            If sw.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException($"No {GetType(T).Name} was shown within {seconds} s.")
            Thread.Sleep(200)
        Loop
    End Function

    Public Function Texts(parent As Control) As String
        Return String.Join(" ", parent.Controls.Cast(Of Control)().Select(Function(c) c.Text & " " & Texts(c)))
    End Function

    Public Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each child In AllControls(c)
                Yield child
            Next
        Next
    End Function

End Module
