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
        ' A run started with arguments closes without the closing form (frmMain_Closing).
        Dim ui = StartMain("-test:start")
        Dim frm = WaitForForm(Of AlreLor.EventLogObserver.frmMain)(90)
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

        Assert.True(CloseMain(frm, ui))
    End Sub


End Class
