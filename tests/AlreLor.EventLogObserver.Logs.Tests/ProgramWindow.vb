Imports System.Reflection
Imports System.Threading
Imports AlreLor.EventLogObserver
Imports AlreLor.Services.RunningApplication
Imports TestsShared

''' <summary>
''' The program started in this process as Main starts it (fresh settings folder, accepted EULA, the
''' EVT logs folder set to a folder of .evtx files made here), and a small answerer that plays the
''' user in the modal dialogs the program opens.
''' </summary>
Public Class ProgramWindow
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "elob-logs-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly LogsFolder As String = Path.Combine(Folder, "winevt")
    Public ReadOnly Main As frmMain
    Private ReadOnly m_Answers As New List(Of Func(Of Form, Boolean))

    Public Sub New()
        Directory.CreateDirectory(LogsFolder)
        For Each ch In {"Application", "System"}
            Dim events As New List(Of EvtxEvent)
            For i = 1 To If(ch = "System", 3, 4)
                events.Add(New EvtxEvent With {.Provider = "Prov" & ch, .EventId = 100 + i, .Level = If(i = 1, 2, 4), .Channel = ch,
                           .TimeCreated = New DateTime(2026, 1, i, 10, 0, 0, DateTimeKind.Utc)}.AddData("Msg", ch & " event " & i))
            Next
            EvtxWriter.Write(Path.Combine(LogsFolder, ch & ".evtx"), events)
        Next

        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Folder)
        Dim ctx As New MyAppContext()
        Dim opts As New ApplicationOptions With {.AppDataFolder = Path.Combine(Folder, "AppData"), .DefaultUserFilesFolder = Path.Combine(Folder, "Documents")}
        opts.DefaultEvtProperties.LogsFolder = LogsFolder
        Dim cfg As New ConfigurationManagerService(ctx.ApplicationName)
        cfg.SetConfig($"EulaIsAccepted_{ctx.ApplicationNameAndVersion}", "True")
        cfg.SetConfig("ApplicationDefaults", AlreLor.Utilities.SerializationHelpers.DumpObject(opts))
        cfg.SetConfig("_Preferences", CLng(MyAppSettings.PreferencesEnum.FastStart).ToString())

        Dim mainMethod = GetType(MyAppContext).Assembly.GetType("AlreLor.EventLogObserver.Main").GetMethod("Main")
        Dim ui As New Thread(Sub() mainMethod.Invoke(Nothing, New Object() {New String() {"-test:logs"}})) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' Mono notes the window's thread only after the handle's creation has run, and until then
        ' Invoke runs on the calling thread: the window is used once Invoke marshals to its thread.
        Main = WaitFor(Function() Application.OpenForms.OfType(Of frmMain)().FirstOrDefault(Function(f) f.IsHandleCreated AndAlso f.Visible AndAlso f.InvokeRequired), 90)
        Dim answerer As New Thread(AddressOf AnswerDialogs) With {.IsBackground = True}
        answerer.Start()
    End Sub

    ''' <summary>Writes a file into the test folder and returns its path.</summary>
    Public Function MakeFile(name As String, text As String) As String
        Dim p = Path.Combine(Folder, name)
        File.WriteAllText(p, text)
        Return p
    End Function

    ''' <summary>The next modal dialog of type T gets this answer (pending answers are tried in the order given).</summary>
    Public Sub Answer(Of T As Form)(action As Action(Of T))
        SyncLock m_Answers
            m_Answers.Add(Function(f)
                              If Not TypeOf f Is T Then Return False
                              action(DirectCast(f, T))
                              Return True
                          End Function)
        End SyncLock
    End Sub

    ''' <summary>Drops the answers an earlier test left unused, so a failed test answers none of the next test's dialogs.</summary>
    Public Sub ForgetAnswers()
        SyncLock m_Answers
            m_Answers.Clear()
        End SyncLock
    End Sub

    ''' <summary>The next file dialog is confirmed with the file name it was given.</summary>
    Public Sub AnswerFileDialogOpen()
        AnswerFileDialog("Open", Nothing)
    End Sub

    ''' <summary>The next file dialog gets this file name (when one is given) and its button is pressed.</summary>
    Public Sub AnswerFileDialog(button As String, fileName As String)
        SyncLock m_Answers
            m_Answers.Add(Function(f)
                              ' Mono shows its file dialogs in a form nested in CommonDialog.
                              If f.GetType().DeclaringType IsNot GetType(CommonDialog) Then Return False
                              If fileName IsNot Nothing Then AllControls(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                              AllControls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = button).PerformClick()
                              Return True
                          End Function)
        End SyncLock
    End Sub

    Private Sub AnswerDialogs()
        Do
            Thread.Sleep(300)
            Try
                For Each f In Application.OpenForms.Cast(Of Form)().ToArray()
                    If Not f.Visible OrElse Not f.Modal Then Continue For
                    SyncLock m_Answers
                        For Each a In m_Answers.ToArray()
                            Dim handled As Boolean = False
                            Try
                                f.Invoke(Sub() handled = a(f))
                            Catch ex As Exception
                                ' An answer that fails on this dialog is used up, so the answers after it still run.
                                Trace.WriteLine(ex.ToString())
                                handled = True
                            End Try
                            If handled Then
                                m_Answers.Remove(a)
                                Exit For
                            End If
                        Next
                    End SyncLock
                Next
            Catch ex As Exception
                Trace.WriteLine(ex.ToString())
            End Try
        Loop
    End Sub

    ''' <summary>Runs on the program's UI thread without waiting (the command may open a modal dialog).</summary>
    Public Sub Post(action As Action)
        Main.BeginInvoke(action)
    End Sub

    Public Shared Function WaitFor(Of T As Class)(probe As Func(Of T), seconds As Integer) As T
        Dim sw = Stopwatch.StartNew()
        Do
            Dim r As T = Nothing
            Try
                r = probe()
            Catch
            End Try
            If r IsNot Nothing Then Return r
            If sw.Elapsed.TotalSeconds > seconds Then Return Nothing
            Thread.Sleep(250)
        Loop
    End Function

    ''' <summary>The first result table of an open event-log view whose caption is the given one, once it has rows.</summary>
    Public Function WaitForGrid(caption As String, Optional seconds As Integer = 60) As DataTable
        Dim grid = WaitFor(Function()
                               Dim v = Application.OpenForms.OfType(Of frmEventLogView)().LastOrDefault(Function(f) f.Text = caption)
                               Dim t = ResultTable(v)
                               Return If(t IsNot Nothing AndAlso t.Rows.Count > 0, t, Nothing)
                           End Function, seconds)
        If grid Is Nothing Then Assert.Fail($"No rows in '{caption}': {Describe()}")
        Return grid
    End Function

    ''' <summary>For a failure message: whether the program's window answers, its open forms and the end of its log.</summary>
    Public Function Describe() As String
        Dim answers = Main.BeginInvoke(New Action(Sub()
                                                  End Sub)).AsyncWaitHandle.WaitOne(5000)
        Dim forms = String.Join("; ", Application.OpenForms.Cast(Of Form)().ToArray().Select(Function(f) $"{f.GetType().Name} '{f.Text}'{If(f.Modal, " (modal)", "")}"))
        Dim log = ""
        For Each file In Directory.GetFiles(Path.Combine(Folder, "AppData", "Logs"))
            Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                log &= reader.ReadToEnd()
            End Using
        Next
        Return $"window answers: {answers}; forms: {forms}; log: {log.Substring(Math.Max(0, log.Length - 3000))}"
    End Function

    Public Shared Function ResultTable(view As frmEventLogView) As DataTable
        If view Is Nothing Then Return Nothing
        Dim ds = TryCast(GridOf(view).DataSource, DataSet)
        Return If(ds Is Nothing OrElse ds.Tables.Count = 0, Nothing, ds.Tables(0))
    End Function

    Public Shared Function GridOf(view As frmEventLogView) As AlreLor.WinForms.ucDatasetGridView
        Return DirectCast(Member(view, "UcDatasetGridView1"), AlreLor.WinForms.ucDatasetGridView)
    End Function

    ''' <summary>A designer field (Friend WithEvents) of a program form.</summary>
    Public Shared Function Member(owner As Object, name As String) As Object
        Dim p = owner.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        If p IsNot Nothing Then Return p.GetValue(owner)
        Return owner.GetType().GetField("_" & name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(owner)
    End Function

    Public Shared Function CallPrivate(owner As Object, name As String, ParamArray args As Object()) As Object
        Return owner.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(owner, args)
    End Function

    Public Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Dim all As New List(Of Control)
        For Each child As Control In c.Controls
            all.Add(child)
            all.AddRange(AllControls(child))
        Next
        Return all
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramWindow)
End Class
