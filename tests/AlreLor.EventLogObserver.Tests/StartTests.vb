Imports System.Threading
Imports AlreLor.Services.RunningApplication

''' <summary>The start of the program as Main joins it: services, logging, command line, main window.</summary>
<Collection("Program")>
Public Class StartTests

    Private ReadOnly m_Program As ProgramFixture

    Public Sub New(program As ProgramFixture)
        m_Program = program
    End Sub

    Private Function InstallCount() As Integer
        Return CInt(m_Program.Settings().GetConfig(InstallationCounters.InstallCounterKey, "0"))
    End Function

    <Fact>
    Public Sub InstallAppRunCountsTheInstallAndEnds()
        Dim before = InstallCount()
        Dim p = m_Program.RunProgram("installapp", 60000)
        Assert.True(p.ExitCode = 0, m_Program.LastOutput)
        Assert.Equal(before + 1, InstallCount())
        ' The run set up logging before it ended.
        Assert.True(File.Exists(Path.Combine(m_Program.Folder, "AppData", "Logs", "Event Log Observer.log")))
    End Sub

    <Fact>
    Public Sub UninstallAppRunEndsWithoutCountingAnInstall()
        Dim before = InstallCount()
        Dim p = m_Program.RunProgram("UninstallApp", 60000)
        Assert.True(p.ExitCode = 0, m_Program.LastOutput)
        Assert.Equal(before, InstallCount())
    End Sub

    <Fact>
    Public Sub MainWindowOpensWithRibbonEventLogTreeAndStartLine()
        Dim mainMethod = GetType(AlreLor.EventLogObserver.MyAppContext).Assembly.GetType("AlreLor.EventLogObserver.Main").GetMethod("Main")
        ' A run started with arguments closes without the closing form (frmMain_Closing).
        Dim ui As New Thread(Sub() mainMethod.Invoke(Nothing, New Object() {New String() {"-test:start"}})) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()

        Dim frm As AlreLor.EventLogObserver.frmMain = Nothing
        Dim sw = Stopwatch.StartNew()
        Do While frm Is Nothing AndAlso sw.Elapsed.TotalSeconds < 90
            Thread.Sleep(250)
            frm = Application.OpenForms.OfType(Of AlreLor.EventLogObserver.frmMain)().FirstOrDefault(Function(f) f.IsHandleCreated AndAlso f.Visible)
        Loop
        Assert.NotNull(frm)
        Thread.Sleep(1000)

        ' Main turns off the cross-thread checks, so the window is read from this thread (a
        ' dialog the window may show, the first-run tutorial, does not block the reads).
        Dim state = Tuple.Create(
            frm.Ribbon.Pages.Count,
            AllControls(frm).OfType(Of AlreLor.EventLogObserver.FilesTreeBrowser.ucComputerEventLogsTreeBrowser)().Any(),
            AllControls(frm).Any(Function(c) c.Text = "Event Logs"),
            frm.Output.HtmlText)

        Assert.True(state.Item1 > 0)
        Assert.True(state.Item2)
        Assert.True(state.Item3)
        Assert.Contains("Event Log Observer", state.Item4)
        Assert.Contains("version 1.7.0 started", state.Item4)
        ' A first start is inside the 20-day trial.
        Assert.Contains("Free trial expires in 20 days", state.Item4)

        frm.BeginInvoke(New Action(AddressOf frm.Close))
        Assert.True(ui.Join(30000))
    End Sub

    Private Shared Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each child In AllControls(c)
                Yield child
            Next
        Next
    End Function

End Class
