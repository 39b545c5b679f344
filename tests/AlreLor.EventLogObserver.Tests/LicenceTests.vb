' Drives the program's licence paths from the test thread while Main runs on its own UI thread.
' The paths are registration against a local registration service process, an expired trial and a
' declined licence agreement, and each ends in a check of what the user saw and what was stored.
' Dialogs are found with WaitForForm, their buttons are pushed through Invoke or BeginInvoke so
' the clicks run on the UI thread, and the main window is closed with CloseMain. The first-run
' date, the EULA flag and PATH are changed before StartMain and put back in Finally blocks.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports AlreLor.EventLogObserver
Imports AlreLor.Services.RunningApplication

''' <summary>
''' Licence and trial as Main and the main window join them: registration goes to the registration
''' service (the always-refusing stand-in on 127.0.0.1), an expired trial and a declined EULA stop
''' the start. The program runs in this process; the test plays the user in its dialogs.
''' </summary>
<Collection("Program")>
Public Class LicenceTests

    Private ReadOnly m_Program As ProgramFixture

    Public Sub New(program As ProgramFixture)
        m_Program = program
    End Sub

    <Fact>
    Public Sub RegisterThisCopySendsOrderAndCodeAndTheServiceRefuses()
        Dim port As Integer
        ' Port 0 lets the system pick a free loopback port. The listener stops at once so the
        ' service process can bind the same number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RegistrationService.exe")
        ' Under Mono the exe runs through the mono launcher with its quoted path as the first
        ' argument; otherwise it starts directly with the port as its only argument.
        Dim onMono = Type.GetType("Mono.Runtime") IsNot Nothing
        Dim server = Process.Start(New ProcessStartInfo(If(onMono, "mono", exe), If(onMono, $"""{exe}"" {port}", port.ToString())) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim received As New List(Of String)
        Try
            ' Output lines arrive on another thread, so the list is locked when written and when
            ' searched. e.Data is Nothing when the stream ends, which the final check skips.
            AddHandler server.OutputDataReceived, Sub(s, e)
                                                      SyncLock received
                                                          received.Add(e.Data)
                                                      End SyncLock
                                                  End Sub
            server.BeginOutputReadLine()
            Dim sw = Stopwatch.StartNew()
            ' Polls for up to 90 seconds until the service writes its first line, which must be
            ' the Listening line.
            Do Until received.Count > 0 OrElse sw.Elapsed.TotalSeconds > 90
                Thread.Sleep(100)
            Loop
            Assert.StartsWith("Listening", received.FirstOrDefault())
            ' The test then expects the program's registration request to reach the process
            ' started above, as the CheckOrder check at the end shows.
            m_Program.Settings().SetConfig("RegistrationServiceUrl", $"http://127.0.0.1:{port}/ProductRegistration.asmx")

            Dim ui = StartMain("-test:licence")
            Dim frm = WaitForForm(Of frmMain)(90)
            ' Ribbon items are found by their Tag text, not their caption; First throws if no item
            ' carries that tag.
            Dim item = frm.Ribbon.Items.Cast(Of DevExpress.XtraBars.BarItem)().First(Function(i) CStr(i.Tag) = "Register This Copy")
            ' BeginInvoke returns at once; Invoke would wait until the click handler ended, and
            ' that handler opens the registration form this thread must still fill in.
            frm.BeginInvoke(New Action(AddressOf item.PerformClick))
            Dim reg = WaitForForm(Of WinForms.frmRegisterProduct)(90)
            ' Order ID, license code, licensee, company.
            Dim boxes = reg.Controls.OfType(Of DevExpress.XtraEditors.TextEdit)().ToList()
            reg.Invoke(Sub()
                           boxes(0).Text = "ORDER-1001"
                           boxes(1).Text = "CODE-2002"
                           boxes(2).Text = "Test User"
                       End Sub)
            ' Again BeginInvoke, since the accept click leads to a message box that this thread
            ' has to find and close.
            reg.BeginInvoke(New Action(AddressOf reg.AcceptButton.PerformClick))
            Dim box = WaitForForm(Of DevExpress.XtraEditors.XtraMessageBoxForm)(60)
            Dim message = Texts(box)
            box.Invoke(Sub() box.Close())
            reg.Invoke(Sub() reg.Close())
            ' The output, registration state and message are captured first and asserted only
            ' after CloseMain, so a failing assertion does not leave the main window running.
            Dim output = frm.Output.HtmlText
            Dim registered = CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct
            Assert.True(CloseMain(frm, ui))

            Assert.Contains("The registration failed", message)
            Assert.Contains("The registration was refused: REFUSED", output)
            Assert.False(registered)
            SyncLock received
                ' The service writes each request as a line starting with CheckOrder; the line
                ' must hold the order ID, code and user name typed into the form.
                Assert.Contains(received, Function(l) l IsNot Nothing AndAlso l.StartsWith("CheckOrder ") AndAlso l.Contains("OrderID=ORDER-1001 RegCode=CODE-2002 UserName=Test User"))
            End SyncLock
        Finally
            ' Killing the service in Finally ends it even when an assertion or a timeout throws.
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ExpiredTrialAsksForACodeAndStopsWhenTheCopyStaysUnregistered()
        Dim state As New SimpleApplicationPersistentState(New MyAppContext().ApplicationName)
        ' The first-run date is kept per major version, so the key depends on the running build.
        Dim key = $"DateFirstRun_{New MyAppContext().ApplicationVersionMajor}"
        Dim saved = state.GetValue(key)
        ' The first run of this major version was 21 days ago: the 20-day trial is over.
        state.SetValue(key, Date.Now.AddDays(-21).ToString("o", Globalization.CultureInfo.InvariantCulture))
        Try
            Dim ui = StartMain("-test:trial")
            Dim ask = WaitForForm(Of DevExpress.XtraEditors.XtraMessageBoxForm)(90)
            Dim question = Texts(ask)
            ' "Do you have a license code?" Yes: the registration form; cancelling it ends the start.
            ask.Invoke(Sub() ask.AcceptButton.PerformClick())
            Dim reg = WaitForForm(Of WinForms.frmRegisterProduct)(90)
            reg.Invoke(Sub() reg.CancelButton.PerformClick())
            ' Main's thread ending within 30 seconds shows the start stopped after the cancelled
            ' registration.
            Assert.True(ui.Join(30000))
            Assert.Contains("20 days evaluation", question)
            Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(f) TypeOf f Is frmMain)
        Finally
            ' A key that was absent before the test is removed and the state saved; otherwise the
            ' earlier value is set back.
            If saved Is Nothing Then state.RemoveValue(key) : state.SaveApplicationState() Else state.SetValue(key, saved)
        End Try
    End Sub

    <Fact>
    Public Sub DeclinedEulaEndsTheStart()
        Dim eulaKey = $"EulaIsAccepted_{New MyAppContext().ApplicationNameAndVersion}"
        ' False for this version's key undoes the acceptance the fixture stored, so this start
        ' shows the agreement again.
        m_Program.Settings().SetConfig(eulaKey, "False")
        Try
            Dim ui = StartMain("-test:eula")
            Dim eula = WaitForForm(Of WinForms.frmQuestionHtmlForm)(90)
            eula.Invoke(Sub() eula.CancelButton.PerformClick())
            Dim warning = WaitForForm(Of DevExpress.XtraEditors.XtraMessageBoxForm)(30)
            Dim text = Texts(warning)
            warning.Invoke(Sub() warning.Close())
            ' Main ends on the exception the refusal throws, after showing it.
            Dim shown = WaitForForm(Of Form)(30, Function(f) f.GetType().FullName.StartsWith("System.Windows.Forms.MessageBox"))
            shown.Invoke(Sub() shown.Close())
            Assert.True(ui.Join(30000))
            Assert.Contains("without accepting the license agreement", text)
            ' NotEqual rather than checking for False: the test only requires that the refusal did
            ' not store True.
            Assert.NotEqual("True", CStr(m_Program.Settings().GetConfig(eulaKey)))
            Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(f) TypeOf f Is frmMain)
        Finally
            ' Restores the acceptance so later tests in the collection start without the agreement
            ' dialog.
            m_Program.Settings().SetConfig(eulaKey, "True")
        End Try
    End Sub

    <Fact>
    Public Sub BuyNowAndOpenDataFolderHandTheirAddressToTheDesktop()
        ' A desktop opener on the PATH that notes what it is given.
        Dim bin = Path.Combine(m_Program.Folder, "bin")
        Directory.CreateDirectory(bin)
        Dim opened = Path.Combine(bin, "opened.txt")
        ' The script appends its first argument as a line, so opened.txt gains one line per click,
        ' in click order.
        File.WriteAllText(Path.Combine(bin, "xdg-open"), $"#!/bin/sh{vbLf}echo ""$1"" >> ""{opened}""{vbLf}")
        ' chmod makes the script executable; a file without the execute bit would not run from
        ' PATH.
        Process.Start("chmod", $"+x ""{Path.Combine(bin, "xdg-open")}""").WaitForExit()
        Dim oldPath = Environment.GetEnvironmentVariable("PATH")
        ' The colon separator and the shell script assume a Unix-like system.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        Try
            Dim ui = StartMain("-test:desktop")
            Dim frm = WaitForForm(Of frmMain)(90)
            Dim clicks = 0
            For Each tag In {"Buy Now", "Open Data Folder"}
                Dim item = frm.Ribbon.Items.Cast(Of DevExpress.XtraBars.BarItem)().First(Function(i) CStr(i.Tag) = tag)
                frm.Invoke(New Action(AddressOf item.PerformClick))
                clicks += 1
                ' Each opener is a process of its own, so the next click waits for this one's line.
                Dim sw = Stopwatch.StartNew()
                ' clicks is the number of lines expected so far: one after the first click, two
                ' after the second. Polling gives up after 30 seconds, and the final assertion
                ' then reports the missing line.
                Do Until (File.Exists(opened) AndAlso File.ReadAllLines(opened).Length >= clicks) OrElse sw.Elapsed.TotalSeconds > 30
                    Thread.Sleep(200)
                Loop
            Next
            Assert.True(CloseMain(frm, ui))
            ' The expected lines follow the click order: the product activation address first,
            ' then the user documents folder.
            Assert.Equal({CommonServiceProviders.AppContext.Extensions.Marketing.GetUrl(IMarketingHelperService.MarketingHelperType.ActivateProduct),
                          CommonServiceProviders.AppContext.UserDocsFolder}, File.ReadAllLines(opened))
        Finally
            ' PATH is restored even on failure, so later tests no longer find the recording script
            ' first.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
    End Sub

End Class
