' Starts the event log viewer: Main sets DPI awareness and visual styles, then SetupOnStart fills
' the shared service registries, configures a rolling log4net file log and DevExpress defaults,
' and hooks every SQLite connection the process opens. Main then registers exit and UI-thread
' exception handlers, stops early for installer command-line switches, applies a skin and enforces
' the trial period before running the main form. Most later steps read
' CommonServiceProviders.AppContext, so SetServices must run first. MyAppContext supplies the
' name, version strings and trial length. The Finally in Main calls CleanServices on every path
' out, including early returns.
Imports System.Runtime.InteropServices
Imports AlreLor.RunningApplication
Imports System.Threading
Imports AlreLor.Services
Imports AlreLor.Services.RunningApplication
Imports AlreLor.Services.UI
Imports AlreLor.WinForms.Services
Imports DevExpress.LookAndFeel
Imports DevExpress.Skins
Imports DevExpress.UserSkins
Imports System.IO
Imports log4net.Appender
Imports log4net.Layout
Imports log4net.Repository.Hierarchy
Imports log4net
Imports AlreLor.WinForms
Imports AlreLor.PortableLogParser

Module Main

    <DllImport("user32.dll")>
    Private Function SetProcessDPIAware() As Boolean
    End Function

    ''' <summary>
    ''' Only a wait cursor is reset to the default; any other cursor is left as it is.
    ''' </summary>
    Sub OnApplicationCommandFinished(sender As Object)
        If (Cursor.Current Is Cursors.WaitCursor) Then
            Cursor.Current = Cursors.Default
        End If
    End Sub

    Private Sub OnApplicationExit(sender As Object, e As EventArgs)

        Try
            'this will be executed in any case (also in debug mode)
            CommonServiceProviders.Logger.Info("Application exit.")
            ' Raised when the message loop ends, so application state is saved once per run; a
            ' failure here is swallowed and only reported when a debugger is attached.
            MyAppSettings.SaveApplicationState()
        Catch ex As Exception
            If Diagnostics.Debugger.IsAttached Then
                System.Windows.Forms.MessageBox.Show("OnAppExit: " + ex.ToString(), "LL - DEBUG", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try


    End Sub

    Private Sub OnApplicationThreadExceptin(sender As Object, e As ThreadExceptionEventArgs)
        ' Once this handler is attached, exceptions thrown on the UI thread while the message loop
        ' runs come here instead of ending the process.
        CommonServiceProviders.ExceptionHandler.HandleAppException(e.Exception)
    End Sub

    ''' <summary>
    ''' Main
    ''' </summary>
    ''' <param name="args"></param>
    <STAThread>
    Public Sub Main(ByVal args As String())
        Try

            ' SetProcessDPIAware is not in user32 before major version 6, so it is called only on Windows,
            ' from that version on. It has to run before any window is created.
            If System.Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso System.Environment.OSVersion.Version.Major >= 6 Then
                SetProcessDPIAware()
            End If
            ' Both calls have to come before the first window; SetCompatibleTextRenderingDefault
            ' throws InvalidOperationException once a window exists.
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)

            ' Creates the app context and services that lines below read, so it has to stay before
            ' the command line is stored and before the license checks.
            SetupOnStart()

            'register this event, which occurs before the application exits.
            AddHandler Application.ApplicationExit, AddressOf OnApplicationExit

            AddHandler Application.ThreadException, AddressOf OnApplicationThreadExceptin
            ' Main's args exclude the executable path, unlike Environment.GetCommandLineArgs used
            ' by InstallCheck and UninstallCheck.
            Dim ca As New CommandLineArguments(args)
            CommonServiceProviders.AppContext.CommandLine = ca

            ' Turns off the WinForms check that throws when a control is touched from a thread
            ' other than the one that created it.
            Control.CheckForIllegalCrossThreadCalls = False
            Dim _isEula As Boolean = CommonServiceProviders.AppContext.Extensions.IsEulaAccepted
            Dim _df As DateTime = CommonServiceProviders.AppContext.Extensions.DateFirstRun.DateFirstRun

            ' InstallCheck runs first, so with both installapp and uninstallapp on the command
            ' line only the install path runs and Main returns.
            If InstallCheck() Then Return
            If UninstallCheck() Then Return

            SetApplicationStyle()


            If Not CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct Then
                ' The trial ends TrialPeriod days after the first run of the current major
                ' version. With the default of 20, a first run at 09:00 puts a launch at 09:01
                ' twenty days later past the limit, while any launch before 09:00 that day still
                ' passes.
                If DateTime.Now > CommonServiceProviders.AppContext.Extensions.DateFirstRun.DateFirstRunLastMajorVersion.AddDays(Convert.ToDouble(CommonServiceProviders.AppContext.Extensions.TrialPeriod)) Then
                    Dim S As String
                    S = "AlreLor Software offers " & CommonServiceProviders.AppContext.Extensions.TrialPeriod & " days evaluation for the users to test and evaluate " & CommonServiceProviders.AppContext.ApplicationName & ". If you want to use it further you will have to buy the license from www.alrelor.com. Do you have a license code?"
                    If CommonServiceProviders.MessageBox.ShowConfirm(S, "") Then
                        Dim fEntr As New frmRegisterProduct
                        If System.Environment.UserInteractive OrElse Type.GetType("Mono.Runtime") IsNot Nothing Then fEntr.ShowDialog()
                    Else
                        Dim sf As New frmAbout
                        If System.Environment.UserInteractive OrElse Type.GetType("Mono.Runtime") IsNot Nothing Then sf.ShowDialog()
                    End If
                    ' Registration is checked again after either dialog, and if it is still
                    ' missing, Main returns. When the session is not interactive no dialog is
                    ' shown, so an unregistered copy past its trial always stops here. (Mono's
                    ' UserInteractive is always False, so under Mono the dialogs are shown.)
                    If CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct = False Then Return
                End If
            End If

            ' As shown, RunOtherFormsFromCmdLineParams always returns False, so the main form is
            ' always created here.
            If RunOtherFormsFromCmdLineParams() = False Then

                Dim frmMain1 As New frmMain()
                ' Registered before Application.Run because Run blocks until the main form closes;
                ' code running while the form is open can resolve the forms service.
                ServiceProviders.Instance.SetProvider(Of IApplicationFormsService)(New MyAppFormsService(frmMain1))
                Application.Run(frmMain1)
            End If
        Catch ex As Exception
            ' Failures in the startup steps above land here; the logger is still available because
            ' CleanServices only disposes it in the Finally below.
            CommonServiceProviders.Logger.Fatal("Unhandled exception in Main", ex)
            MsgBox(ex.ToString())
        Finally
            CleanServices()
        End Try
    End Sub

    Private Sub SetApplicationStyle()
        Try
            ' Bonus skins must be registered before the holiday skin names below can be assigned.
            BonusSkins.Register()
            SkinManager.EnableFormSkins()
            SkinManager.EnableMdiFormSkins()
            ' Each holiday window is built from t.Year, so the year-end period is split into two
            ' checks, one in December and one in January. Both bounds are exclusive: startTime is
            ' midnight, so the start day counts from just after 00:00, and the end day never
            ' counts. The first matching window sets its skin and returns, skipping the saved
            ' style.
            If MyAppSettings.CheckPreferencesFlags(MyAppSettings.PreferencesEnum.NoHolidaySkins) = False Then

                Dim t As DateTime
                t = DateTime.Now
                ' Set the starting time and ending time (notice that is in the same year).
                Dim startTime As New DateTime(t.Year, 12, 23)
                Dim endTime As New DateTime(t.Year, 12, 31)

                If t > startTime AndAlso t < endTime Then
                    UserLookAndFeel.Default.SkinName = "Xmas 2008 Blue"
                    Exit Sub
                End If

                startTime = New DateTime(t.Year, 1, 1)
                endTime = New DateTime(t.Year, 1, 3)

                If t > startTime AndAlso t < endTime Then
                    UserLookAndFeel.Default.SkinName = "Xmas 2008 Blue"
                    Exit Sub
                End If

                startTime = New DateTime(t.Year, 10, 28)
                endTime = New DateTime(t.Year, 11, 1)
                If t > startTime AndAlso t < endTime Then
                    UserLookAndFeel.Default.SkinName = "Pumpkin"
                    Exit Sub
                End If

                startTime = New DateTime(t.Year, 2, 13)
                endTime = New DateTime(t.Year, 2, 15)
                If t > startTime AndAlso t < endTime Then
                    UserLookAndFeel.Default.SkinName = "Valentine"
                    Exit Sub
                End If

                startTime = New DateTime(t.Year, 6, 21)
                endTime = New DateTime(t.Year, 6, 26)
                If t > startTime AndAlso t < endTime Then
                    UserLookAndFeel.Default.SkinName = "Summer 2008"
                    Exit Sub
                End If

                startTime = New DateTime(t.Year, 3, 20)
                endTime = New DateTime(t.Year, 3, 25)
                If t > startTime AndAlso t < endTime Then
                    UserLookAndFeel.Default.SkinName = "Springtime"
                    Exit Sub
                End If

            End If

            ' Reached only when holiday skins are disabled or no window matched; applies the
            ' user's saved skin and palette.
            UserLookAndFeel.Default.SetSkinStyle(MyAppSettings.ApplicationStyle, MyAppSettings.ApplicationStylePalette)


        Catch ex As Exception
            CommonServiceProviders.Logger.Error("Error in Set Application Style." + ex.Message)
            ' A styling failure is reported but not rethrown, so the application starts with
            ' whatever skin is in effect.
            MsgBox("Error in Set Application Style." + ex.Message)
        End Try


    End Sub

    Private Sub SetupOnStart()
        ' Must run first: the log path below reads the application name from the app context that
        ' SetServices creates.
        SetServices()
        If Not Directory.Exists(Path.Combine(MyAppSettings.Options.AppDataFolder, "Logs")) Then
            AlreLor.Helpers.CreateFolderRecursive(Path.Combine(MyAppSettings.Options.AppDataFolder, "Logs"))
        End If

        ' Configures log4net in code on the root logger. The pattern gives date, milliseconds
        ' since start padded to 4, thread, level padded to 5, logger name, nested context and
        ' message.
        Dim root As Hierarchy = CType(LogManager.GetRepository(), Hierarchy)
        Dim layout As New PatternLayout With {
            .ConversionPattern = "%d %-4r [%t] %-5p %c %x - %m%n"
        }
        layout.ActivateOptions()
        ' Size-based rolling keeps the active file plus at most 5 backups of about 10 MB each.
        ' StaticLogFileName keeps writing to the same name, for example Logs\Event Log
        ' Observer.log under AppDataFolder, while older content moves to numbered backups.
        Dim app As New RollingFileAppender With {
            .AppendToFile = True,
            .File = Path.Combine(MyAppSettings.Options.AppDataFolder, "Logs", CommonServiceProviders.AppContext.ApplicationName + ".log"),
            .Layout = layout,
            .MaxSizeRollBackups = 5,
            .MaximumFileSize = "10MB",
            .RollingStyle = RollingFileAppender.RollingMode.Size,
            .StaticLogFileName = True
        }
        ' log4net only applies the property values set above once ActivateOptions has been called.
        app.ActivateOptions()
        root.Root.AddAppender(app)
        ' Level All filters nothing at the root, and Configured marks the repository as set up so
        ' the appender is used.
        root.Root.Level = log4net.Core.Level.All
        root.Configured = True

        ' These DevExpress defaults are set before any form is created; SetupOnStart runs ahead of
        ' every window in Main.
        DevExpress.XtraEditors.WindowsFormsSettings.SetDPIAware()
        DevExpress.XtraEditors.WindowsFormsSettings.AllowAutoScale = DevExpress.Utils.DefaultBoolean.[True]
        DevExpress.XtraEditors.WindowsFormsSettings.ForceDirectXPaint()

        DevExpress.XtraEditors.WindowsFormsSettings.AllowDpiScale = True
        DevExpress.XtraEditors.WindowsFormsSettings.ColumnFilterPopupMode = DevExpress.XtraEditors.ColumnFilterPopupMode.Excel
        DevExpress.XtraEditors.WindowsFormsSettings.AllowDefaultSvgImages = DevExpress.Utils.DefaultBoolean.[True]
        DevExpress.XtraEditors.WindowsFormsSettings.TouchUIMode = DevExpress.LookAndFeel.TouchUIMode.Default
        DevExpress.XtraEditors.WindowsFormsSettings.ScrollUIMode = DevExpress.XtraEditors.ScrollUIMode.Desktop
        DevExpress.XtraEditors.WindowsFormsSettings.PopupMenuStyle = DevExpress.XtraEditors.Controls.PopupMenuStyle.Default
        DevExpress.XtraEditors.WindowsFormsSettings.UseAdvancedFilterEditorControl = DevExpress.Utils.DefaultBoolean.[True]
        DevExpress.XtraEditors.WindowsFormsSettings.DefaultAllowHtmlDraw = True
        DevExpress.XtraEditors.WindowsFormsSettings.FilterCriteriaDisplayStyle = DevExpress.XtraEditors.FilterCriteriaDisplayStyle.Visual
        AlreLor.WinForms.CalculatedFieldEditor.CustomFunctions.Helpers.RegisterAllOperators()

        ' Registers a builder under the key s3 that turns a Uri into a Stream, used by
        ' StreamFactory.
        InputOutput.StreamFactory.StreamBuilders("s3") = New Func(Of Uri, Stream)(AddressOf S3Stream.OpenS3Stream)

        ' Supplies the saved default properties for the EVT input format before any parser is
        ' created.
        PortableLogParser.Common.ParsingReaderFactory.SetInputFormatDefaultProperties("EVT", MyAppSettings.Options.DefaultEvtProperties)

        ' This runs after every successful connection open, so each connection gets the parsing
        ' module and the extensions. The first extension that throws skips all the ones after it,
        ' but the connection stays open.
        ' Each connection's module is disposed when that connection closes, while SQLite still holds
        ' it: a database kept open by an undisposed command would otherwise outlive the module, whose
        ' finalizer then calls SQLite with callbacks already collected.
        Dim connectionModules As New System.Runtime.CompilerServices.ConditionalWeakTable(Of System.Data.SQLite.SQLiteConnection, PortableLogParser.Common.ParsingModule)
        ' The module is added to connectionModules right after CreateModule succeeds. If
        ' CreateModule throws, nothing is stored and the closing handler has nothing to dispose.
        ' If an extension load fails afterwards, the module stays recorded and is still disposed
        ' on close. The table holds its connection keys weakly, so it does not keep a connection
        ' alive.
        Dim afterSucesfullConnectionOpen As Action(Of System.Data.SQLite.SQLiteConnection) = Sub(_cnn)
                                                                               Try
                                                                                   Dim _pm As New PortableLogParser.Common.ParsingModule()
                                                                                   _cnn.CreateModule(_pm)
                                                                                   connectionModules.Add(_cnn, _pm)
                                                                                   ' Each call loads one init entry point from the
                                                                                   ' SQLite interop library into this connection; the
                                                                                   ' order decides which extensions are skipped when
                                                                                   ' one fails.
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_completion_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_xml_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_json_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_re_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_regexp_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_csv_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_decimal_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_eval_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_exec_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_explain_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_fileio_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_ieee_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_nextchar_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_ora_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_percentile_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_prefixes_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_series_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_spellfix_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_stats_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_text_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_totype_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_uuid_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_zipfile_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_crypto_init")
                                                                                   _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_fts5_init")
                                                                                   ' These three entry points are loaded only in a
                                                                                   ' 64-bit process; a 32-bit process never gets them.
                                                                                   If Environment.Is64BitProcess Then
                                                                                       _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_zorder_init")
                                                                                       _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_unicode_init")
                                                                                       _cnn.LoadExtension("SQLite.Interop.dll", "sqlite3_vsv_init")
                                                                                   End If
                                                                               Catch ex As Exception
                                                                                   ' Extension failures are only passed to the debug
                                                                                   ' exception handler, so opening the connection still
                                                                                   ' succeeds.
                                                                                   CommonServiceProviders.ExceptionHandler.HandleDebugException(ex)
                                                                               End Try
                                                                           End Sub
        ' Changed is a static event, so both handlers fire for every SQLiteConnection in the
        ' process, including ones opened by libraries.
        AddHandler System.Data.SQLite.SQLiteConnection.Changed, Sub(sender, e) If e.EventType = System.Data.SQLite.SQLiteConnectionEventType.Opened Then afterSucesfullConnectionOpen(CType(sender, System.Data.SQLite.SQLiteConnection))
        AddHandler System.Data.SQLite.SQLiteConnection.Changed, Sub(sender, e)
                                                                    Dim _pm As PortableLogParser.Common.ParsingModule = Nothing
                                                                    ' TryGetValue skips connections that never got a
                                                                    ' module. Removing the entry lets the same
                                                                    ' connection get a fresh module if it is opened
                                                                    ' again, since ConditionalWeakTable.Add rejects a
                                                                    ' key already present.
                                                                    If e.EventType = System.Data.SQLite.SQLiteConnectionEventType.Closing AndAlso connectionModules.TryGetValue(CType(sender, System.Data.SQLite.SQLiteConnection), _pm) Then
                                                                        connectionModules.Remove(CType(sender, System.Data.SQLite.SQLiteConnection))
                                                                        _pm.Dispose()
                                                                    End If
                                                                End Sub


    End Sub

    Private Sub SetServices()
        ' The context is passed to the common WinForms registration before it is published on
        ' CommonServiceProviders.
        Dim ac As New MyAppContext()
        ServiceHelpers.RegisterCommonWinFormsServices(ac)
        CommonServiceProviders.AppContext = ac
        ServiceProviders.Instance.SetProvider(Of IMarketingHelperService)(New MarketingHelperService())
        ' The license helper is created for the Ls license type; UninstallCheck later calls its
        ' static GetRegistrationWebService.
        ServiceProviders.Instance.SetProvider(Of ILicenseHelpersService)(New LicenseHelpersService(ILicenseHelpersService.LicenseTypeEnum.Ls))
        Dim svcImages = New DxGlobalImageCollectionService() With {
            .DefaultImageType = DevExpress.Utils.Design.ImageType.Svg,
            .UseAlreLorImages = True
        }
        ServiceProviders.Instance.SetProvider(Of IGlobalImagesCollectionService)(svcImages)
        ServiceProviders.Instance.SetProvider(Of ICommonDialogsService)(New MyWinCommonDialogsService())

        GlobalExceptionStack.Register()
        WinCommonDialogsService.UseSkinnableCommonDialogs = False

    End Sub

    Private Sub CleanServices()
        Try
            ' The logger is disposed only when it implements IDisposable; the null-conditional
            ' call also covers a logger that is Nothing.
            Dim dispose = TryCast(CommonServiceProviders.Logger, IDisposable)
            dispose?.Dispose()

        Catch ex As Exception
            ' Trace is used because the logger may already be disposed at this point.
            Trace.WriteLine("CleanServices Exception handler (developers responsibility)" + ex.ToString())
        End Try

    End Sub


    Private Function RunOtherFormsFromCmdLineParams() As Boolean
        Return False
    End Function

    Private Function InstallCheck() As Boolean
        Try
            Dim _mustInstall As Boolean = False
            For Each arg In Environment.GetCommandLineArgs
                ' The match ignores case and surrounding spaces, so " InstallApp " counts. The
                ' loop scans every argument, including the executable path at index 0.
                If arg.Trim().ToLower() = "installapp" Then
                    _mustInstall = True
                    Exit For
                End If
            Next

            If _mustInstall = False Then Return False
            InstallationCounters.IncreaseInstallCounter()

        Catch ex As Exception
            GlobalAppProperties.Logger.Error("Error while updating the installation details. The installer will continue with installation of the application (don't worry you should be able to use it normally).", ex)
        End Try
        ' Reached both after the counter update and after any exception in the Try, so once the
        ' scan has started, Main stops on every path except a missing switch.
        Return True
    End Function

    Private Function UninstallCheck() As Boolean
        Try
            Dim _mustUninstall As Boolean = False
            For Each arg In Environment.GetCommandLineArgs
                If arg.Trim().ToLower() = "uninstallapp" Then
                    _mustUninstall = True
                    Exit For
                End If
            Next

            If _mustUninstall = False Then Return False
            Try
                Dim _wst As String
                ' The web service is called only for a registered copy. An exception from it skips
                ' BackupImportantData, because both calls share the inner Try.
                If CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct Then
                    _wst = LicenseHelpersService.GetRegistrationWebService().Uninstall(CommonServiceProviders.AppContext.ApplicationCodeName, CommonServiceProviders.AppContext.ApplicationVersion, CommonServiceProviders.AppContext.Extensions.License.OrderID, CommonServiceProviders.AppContext.Extensions.License.RegistrationCode)
                End If

                Helpers.BackupImportantData(False)
            Catch ex As Exception
                GlobalAppProperties.Logger.Error("Error while uploading the uninstall details. The installer will continue with removing the application from the system.", ex)
            End Try

        Catch ex As Exception
            ' Failures outside the inner Try, such as the argument scan, show a warning instead of
            ' only being logged; the function still returns True.
            CommonServiceProviders.MessageBox.ShowWarning("Error while removing the application. The installer will continue with removing the application from the system. ERROR: " & ex.Message, "")
        End Try
        Return True
    End Function

End Module

Public Class MyAppContext
    Implements IAppContext

    Friend Const ApplicationNameConst As String = "Event Log Observer"
    Public Const ApplicationVersionConst As String = "1.7.0"
    Friend Const ApplicationCodeNameConst As String = "ELOB"
    Friend Const WebLinkConst As String = "www.eventlogtools.example"
    Friend Const ShortDescriptionConst As String = "Powerful Windows event log viewer"

    Friend Const ApplicationVersionMajorConst As String = "1"
    Friend Const ApplicationVersionMinorConst As String = "7"
    Friend Const ApplicationVersionPatchConst As String = "0"
    Friend Const CopyrightMessage As String =
        "Copyright (C) 2024"


    ''' <summary>
    ''' The string constants are converted to Integer on return, so "7" yields 7 for the minor part.
    ''' </summary>
    ReadOnly Property ApplicationVersionMajor As Integer Implements IAppContext.ApplicationVersionMajor
        Get
            Return ApplicationVersionMajorConst
        End Get
    End Property
    ReadOnly Property ApplicationVersionMinor As Integer Implements IAppContext.ApplicationVersionMinor
        Get
            Return ApplicationVersionMinorConst
        End Get
    End Property
    ReadOnly Property ApplicationVersionPatch As Integer Implements IAppContext.ApplicationVersionPatch
        Get
            Return ApplicationVersionPatchConst
        End Get
    End Property
    ReadOnly Property ApplicationName As String Implements IAppContext.ApplicationName
        Get
            Return ApplicationNameConst
        End Get
    End Property
    ReadOnly Property ApplicationCodeName As String Implements IAppContext.ApplicationCodeName
        Get
            Return ApplicationCodeNameConst
        End Get

    End Property
    ''' <summary>
    ''' Built from ApplicationVersion, giving "Event Log Observer 1.7.0" with the constants shown.
    ''' </summary>
    ReadOnly Property ApplicationNameAndVersion As String Implements IAppContext.ApplicationNameAndVersion
        Get
            Return Me.ApplicationName + " " + Me.ApplicationVersion
        End Get
    End Property
    ReadOnly Property ApplicationVersion As String Implements IAppContext.ApplicationVersion
        Get
            ' Composed from the three integer parts rather than ApplicationVersionConst; with the
            ' constants shown both read 1.7.0, and ApplicationVersionShort gives 1.7.
            Return $"{ApplicationVersionMajor}.{ApplicationVersionMinor}.{ApplicationVersionPatch}"
        End Get
    End Property
    ReadOnly Property ApplicationVersionShort As String Implements IAppContext.ApplicationVersionShort
        Get

            Return $"{ApplicationVersionMajor}.{ApplicationVersionMinor}"

        End Get
    End Property

    Public Property CommandLine As CommandLineArguments Implements IAppContext.CommandLine

    ''' <summary>
    ''' Backed by a preferences flag in MyAppSettings rather than by this instance, so every
    ''' MyAppContext reads and changes the same value.
    ''' </summary>
    Public Property DebugMode As Boolean Implements IAppContext.DebugMode
        Get
            Return MyAppSettings.CheckPreferencesFlags(MyAppSettings.PreferencesEnum.DebugMode)
        End Get
        Set(value As Boolean)
            MyAppSettings.SetPreferencesFlags(MyAppSettings.PreferencesEnum.DebugMode, value)
        End Set
    End Property

    ''' <summary>
    ''' Stored in MyAppSettings.Options, so the folder is shared with every other reader of those
    ''' options.
    ''' </summary>
    Public Property UserDocsFolder As String Implements IAppContext.UserDocsFolder
        Get
            Return MyAppSettings.Options.DefaultUserFilesFolder
        End Get
        Set(ByVal value As String)

            MyAppSettings.Options.DefaultUserFilesFolder = value
        End Set
    End Property

    Public Property Extensions As IAppContextEx Implements IAppContext.Extensions
        Get
            Return m_Extensions
        End Get
        Set(value As IAppContextEx)
            m_Extensions = value
        End Set
    End Property

    ''' <summary>
    ''' The 20-day trial length used by the expiry check in Main comes from this default; assigning
    ''' Extensions replaces it.
    ''' </summary>
    Private m_Extensions As New WinAppContextExBase() With {.TrialPeriod = 20}
End Class
