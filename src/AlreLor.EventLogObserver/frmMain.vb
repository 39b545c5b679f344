' Hosts the main ribbon window of an event log viewer: it wires logging and UI services, writes
' startup information, and turns ribbon commands, dropped files and command-line arguments into
' child windows. File opening goes through OpenFile, which sends dashboard layouts to a designer,
' saved dashboard files to a viewer after a password retry loop, and everything else to
' OpenLogFile, where the chosen dialog filter decides the query input type and options. Query and
' dashboard viewers dock as tabbed MDI children through OpenMdiForm, while designers open as
' separate top-level windows through OpenSdiForm. A lazily created step-by-step guide calls back
' into SetLesson for each step and into TutorialFinished at the end.
Imports System.ComponentModel
Imports System.Environment
Imports System.IO
Imports System.Text
Imports System.Threading
Imports DevExpress.Compression
Imports DevExpress.DashboardCommon
Imports DevExpress.Utils.VisualEffects
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraSplashScreen
Imports EventLogObserverCommon
Imports AlreLor.Extensions
Imports AlreLor.InputOutput
Imports AlreLor.Services.RunningApplication
Imports AlreLor.Utilities
Imports AlreLor.WinForms

Public Class frmMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Logger built from the output window and added to the current multi-logger in
    ''' SetFormServices; it stays Nothing when no multi-logger exists.
    ''' </summary>
    Private m_OutputLoggerService As Services.ILogger = Nothing
    ''' <summary>
    ''' Baseline font sizes captured once in SetFormServices before any scaling, so each later
    ''' ApplyApplicationSettings call scales from the original size instead of compounding on an
    ''' already scaled font.
    ''' </summary>
    Private m_DefaultFontSize As Single
    Private m_DefaultMenuFontSize As Single
    ''' <summary>
    ''' Created on the first StartTutorial call and reused by later calls.
    ''' </summary>
    Private m_StepByStepGuide As StepByStepGuide = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property Output As WinForms.ucOutputWindow
        Get
            Return m_Output
        End Get
    End Property
    Public Property PropertiesObject() As Object
        Get
            Return grdProperties.SelectedObject
        End Get
        Set(ByVal value As Object)
            ' Assigning an object also reveals the docked properties panel, so callers do not have
            ' to show it first.
            pnlProperties.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Visible
            grdProperties.SelectedObject = value
        End Set
    End Property

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

        ' Enables file drops; DragEnter and DragDrop below pass dropped files to OpenFile.
        Me.AllowDrop = True

        Ribbon.ApplicationCaption = WinForms.GlobalProperties.AppContext.ApplicationName

        ' All startup steps share this handler, so a failure in one skips the rest, including
        ' loading the logs tree.
        Try
            GlobalAppProperties.MyAppForms.StatusBarText = "Copyright (C) 2024"
            ' Registers the output-window logger and the alert and report-saved services, sets
            ' icon scaling, records the baseline font sizes and applies font scaling.
            SetFormServices()

            If UserInteractive Then
                ' The splash screen appears in an interactive session when command-line arguments
                ' are present and the FastStart preference is off; a failure to show it is
                ' reported as a debug exception and startup continues.
                If CommonServiceProviders.AppContext.CommandLine.Arguments.Count <> 0 AndAlso Not MyAppSettings.CheckPreferencesFlags(MyAppSettings.PreferencesEnum.FastStart) Then
                    Try
                        SplashScreenManager.ShowForm(GetType(frmSplashScreen))
                        ' The splash itself is closed from OnShown, one second after the main form
                        ' appears.
                        SplashScreenManager.Default.Properties.ClosingDelay = 2000
                    Catch ex As Exception
                        CommonServiceProviders.ExceptionHandler.HandleDebugException(ex)
                    End Try
                End If
            End If

            SetTabletMode()
            Output.AllowCopyInTrial = True
            ' Index {0} supplies both the date and the time, and the argument order does not
            ' follow index order: the last argument fills {7}.
            Output.AppendHighlightLine(String.Format("Application ""{1}"" (code name {7}), version {2} started on {0:d} {0:t}. Licensed to {3} . Edition type: {4:G}. First run on {5:d} (this version on {6:d}).",
                                                     DateTime.Now,
                                                     CommonServiceProviders.AppContext.ApplicationName,
                                                     CommonServiceProviders.AppContext.ApplicationVersion,
                                                     CommonServiceProviders.AppContext.Extensions.License.LicensedUserFullName,
                                                     CommonServiceProviders.AppContext.Extensions.License.EditionName,
                                                     CommonServiceProviders.AppContext.Extensions.DateFirstRun.DateFirstRun,
                                                     CommonServiceProviders.AppContext.Extensions.DateFirstRun.DateFirstRunLastVersion,
                                                     CommonServiceProviders.AppContext.ApplicationCodeName))

            ' Sets the registration link caption and hint from the license state; unregistered
            ' copies also get a trial countdown line in the output window.
            CheckProdutRegistrationOnLoad()

            ' With a debugger attached the test button is always visible and the output window
            ' panel keeps its designed state; otherwise the button appears only in ribbon
            ' customization and the panel follows the OpenOutputWindowOnStart preference.
            If System.Diagnostics.Debugger.IsAttached Then
                btnTest.Visibility = BarItemVisibility.Always
            Else
                btnTest.Visibility = BarItemVisibility.OnlyInCustomizing

                If MyAppSettings.CheckPreferencesFlags(MyAppSettings.PreferencesEnum.OpenOutputWindowOnStart) Then
                    pnlOutputWindow.Visibility = DockVisibility.Visible
                Else
                    pnlOutputWindow.Visibility = DockVisibility.AutoHide
                End If
            End If

            ' Fills the skin and palette galleries; clicks reach galSkins_GalleryItemClick and
            ' galPalleteSkins_ItemClick, which store the choice in the settings.
            DevExpress.XtraBars.Helpers.SkinHelper.InitSkinGallery(galMenuSkins, True, True)
            DevExpress.XtraBars.Helpers.SkinHelper.InitSkinPaletteGallery(galPalleteSkins, True, True)

            ' ProcessCommandLine returns True whenever any argument exists, so a command-line
            ' start skips the update prompt. The prompt appears when the stored day of year
            ' differs from today's by more than 45: stored 100 and today 150 gives 50, so the user
            ' is asked, and 150 is stored before the answer, so declining also restarts the
            ' interval.
            If Not ProcessCommandLine() Then
                If System.Diagnostics.Debugger.IsAttached = False AndAlso Math.Abs(MyAppSettings.AutoUpdateCheckedDayOfYear - Today.DayOfYear) > 45 Then
                    MyAppSettings.AutoUpdateCheckedDayOfYear = Today.DayOfYear
                    Dim res = CommonServiceProviders.MessageBox.ShowConfirm("It's been a while since you've checked for updates? Do you want to check for updates now?", "")
                    If res Then
                        WinForms.HelpersUI.CheckForUpdates()
                    End If
                End If
            End If

            ' Loaded last, after the ribbon and panels are configured.
            LoadLogsTree()

        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub
    Private Sub LoadLogsTree()
        Try
            ' Errors here are reported without stopping the load handler, because this method has
            ' its own handler.
            UcComputerEventLogsTreeBrowser1.LoadData()
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub
    Private Sub EditDataConnection()
        ' File picker limited to the encrypted connection extension and starting in the shared
        ' connection storage folder; an empty result means the user cancelled, and nothing is
        ' edited.
        Dim fi As String = GlobalProperties.CommonFileDialogs.ShowOpenFile(String.Format("Encrypted data connection file|*{0}", ".dtasrccfgllenc"), 0, WinForms.XtraDataSources.FileDataSourcesStorageSercive.GlobalDbConnectionStorageLocation)
        If Not String.IsNullOrEmpty(fi) Then
            WinForms.XtraDataSources.XtraDataSourcesHelpers.EditSavedConnection(fi, Me)
        End If
    End Sub
    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        Try
            If MyAppSettings.WriteOutputWindowToLogFile Then
                ' Date.Now.ToString gives culture-dependent text, so ':' and '/' are replaced with
                ' '-' to make the timestamp usable inside a file name.
                IO.File.WriteAllText(Path.Combine(MyAppSettings.Options.AppDataFolder, "LplOutput." & Date.Now.ToString.Replace(":", "-").Replace("/", "-") & ".html"), Output.HtmlText)
            End If

            ' Any command-line start ends the closing routine here, skipping the closing form and
            ' the backup check; the output log above is still written.
            If CommonServiceProviders.AppContext.CommandLine.Arguments.Count > 0 Then
                Return
            End If
            ' The closing form appears for unregistered copies and for registered copies whose
            ' license type is Trial.
            If Not CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct OrElse CommonServiceProviders.AppContext.Extensions.License.LicenseType = Services.RunningApplication.ILicenseHelpersService.LicenseTypeEnum.Trial Then
                WinForms.frmClosingForm.ShowClosingForm(Me, "")
            End If
            ' The Date.MaxValue test guards AddDays, which throws when adding days to the maximum
            ' date. A last backup 12 days ago plus 10 days falls 2 days before today, so the
            ' backup runs; one 5 days ago falls 5 days ahead, so it is skipped.
            If MyAppSettings.LastTimeFileBackupWasMade <> Date.MaxValue AndAlso MyAppSettings.LastTimeFileBackupWasMade.AddDays(10) <= Date.Today Then
                Helpers.BackupImportantData(True)
            End If
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub
    Protected Overrides Sub OnShown(e As EventArgs)
        Dim regCheck As Boolean = False
        MyBase.OnShown(e)

        Try
            ' A background task waits one second and then closes the splash screen, so the main
            ' form has been visible briefly before the splash goes; errors inside the task are
            ' ignored.
            Dim t As New Task(Sub()
                                  Try
                                      Thread.Sleep(1000)
                                      SplashScreenManager.CloseForm()
                                  Catch ex As Exception

                                  End Try
                              End Sub)
            t.Start()
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleDebugException(ex)
        End Try

        Try
            ' When the product is not activated the activation wizard is shown, and any result
            ' other than OK shows a warning and shuts the application down.
            If regCheck And System.Diagnostics.Debugger.IsAttached OrElse Not MyAppSettings.IsActivated Then
                Dim frmActivateProduct As New WinForms.frmActivationWizard
                If frmActivateProduct.ShowDialog <> System.Windows.Forms.DialogResult.OK Then
                    GlobalProperties.MessageBoxes.ShowWarning("Failed to activate the license. Please activate the product to continue using it.", "")
                    Close()
                    Application.Exit()
                    Me.Close()
                End If
            End If

            ' The tutorial starts by itself on the first run of the latest version.
            If GlobalProperties.AppContext.Extensions.DateFirstRun.IsFirstRunLatestVersion Then
                StartTutorial()
            End If

            ' Downloading the maps on start follows a user option.
            If MyAppSettings.Options.DownloadEvtxECmdMapsOnStart = True Then
                Helpers.UpdateEvtxECmdMapsFromGitRepository()
            End If
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleDebugException(ex)
        End Try
    End Sub

    Private Sub galSkins_GalleryItemClick(sender As Object, e As DevExpress.XtraBars.Ribbon.GalleryItemClickEventArgs) Handles galMenuSkins.GalleryItemClick
        Try
            ' Stores the clicked gallery item's Tag as the application style; a failing cast or
            ' setter is reported as a warning.
            MyAppSettings.ApplicationStyle = CType(e.Item.Tag, String)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleWarningException(ex)
        End Try
    End Sub

    Private Sub galPalleteSkins_ItemClick(sender As Object, e As DevExpress.XtraBars.Ribbon.GalleryItemClickEventArgs) Handles galPalleteSkins.GalleryItemClick
        Try
            ' Same as the style gallery, but failures go to HandleAppException.
            MyAppSettings.ApplicationStylePalette = CType(e.Item.Tag, String)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub
    Private Sub Form1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop
        ' Each dropped path goes to OpenFile, which chooses designer, dashboard viewer or log
        ' query by extension.
        Dim filePaths As String() = e.Data.GetData(DataFormats.FileDrop, True)

        For Each fip As String In filePaths
            OpenFile(fip)
        Next
    End Sub

    Private Sub Form1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragEnter
        ' The Copy effect is set when file-drop data is present; for other data the effect is left
        ' unchanged and the drop is not accepted.
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub
    Private Sub LabelControl1_HyperlinkClick(sender As Object, e As DevExpress.Utils.HyperlinkClickEventArgs) Handles lnkStaticBuyUpgrade.HyperlinkClick
        Try
            ' The link target is the href embedded in the caption built by
            ' CheckProdutRegistrationOnLoad.
            AlreLor.Utilities.ShellHelpers.Open(e.Link)
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleWarningException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles the "open" and "edit" arguments, both of which may be given in one call. Returns
    ''' True whenever the argument list is non-empty, even if it holds neither key, and False
    ''' otherwise.
    ''' </summary>
    Private Function ProcessCommandLine() As Boolean
        Dim args = CommonServiceProviders.AppContext.CommandLine

        If args.Arguments Is Nothing OrElse args.Arguments.Count = 0 Then
            Return False
        End If

        Dim p As String = Nothing

        ' The code treats a Nothing result as an absent key.
        p = args("open")
        If p IsNot Nothing Then
            OpenFile(p)
        End If

        p = args("edit")
        If p IsNot Nothing Then
            OpenFileInDesigner(p)
        End If

        Return True
    End Function

    ''' <summary>
    ''' The first attempt uses an empty password; each WrongPasswordException asks for a password
    ''' again, and an empty entry cancels without opening anything. A loaded file is shown in a new
    ''' viewer docked as an MDI tab.
    ''' </summary>
    Public Sub OpenDashboardFile(path As String)
        Dim dashboard As EventLogObserverFile = Nothing
        Dim pwd As String = ""

        While True
            Try
                dashboard = EventLogObserverFile.OpenFile(path, pwd)
                Exit While
            Catch e As WrongPasswordException
                pwd = WinForms.InputBox.ShowPasswordBox("Please enter valid password to open this file", "Password protected dashboard")
                If pwd = "" Then Return
            End Try
        End While

        If dashboard IsNot Nothing Then
            Dim frmDashboard = New frmDashboardView()
            frmDashboard.OpenFile(dashboard)
            OpenMdiForm(frmDashboard)
        End If

    End Sub
    ''' <summary>
    ''' The designer opens as a separate window, and the file is loaded after the window is up.
    ''' </summary>
    Public Sub OpenFileInDesigner(ByVal path As String)
        Dim dd As frmDashboardEdit = CreateDashboardDesignerForm()
        OpenSdiForm(dd)
        ' BeginInvoke queues the load on the UI message loop so it runs after Show completes; it
        ' needs the window handle that Show creates, so OpenSdiForm has to come first.
        dd.BeginInvoke(Sub() dd.OpenFile(path))
        dd.Focus()
    End Sub
    ''' <summary>
    ''' For a hidden form the first call docks it as a tab in TabbedView1 and shows it; calls for an
    ''' already visible form only focus it. The status text is reset in Finally even if Show throws.
    ''' </summary>
    Public Sub OpenMdiForm(frm As Form)
        If Not frm.Visible Then
            Try
                GlobalAppProperties.MyAppForms.StatusBarText = $"Loading form '{frm.Text}'..."
                frm.MdiParent = Me
                TabbedView1.AddDocument(frm).Image = imgList.Images(4)
                frm.Show()
            Finally
                GlobalAppProperties.MyAppForms.StatusBarText = "Copyright (C) 2024"
            End Try
        End If
        frm.Focus()
    End Sub

    Public Sub OpenSdiForm(frm As Form)
        ' Shows the form as its own taskbar window with no MDI parent; an already visible form is
        ' only focused.
        If Not frm.Visible Then
            Try
                frm.ShowInTaskbar = True
                GlobalAppProperties.MyAppForms.StatusBarText = $"Loading form '{frm.Text}'..."
                frm.Show()
            Finally
                GlobalAppProperties.MyAppForms.StatusBarText = "Copyright (C) 2024"
            End Try
        End If
        frm.Focus()
    End Sub
    ''' <summary>
    ''' The designer starts with an empty Dashboard in a maximized window; callers load content or
    ''' start a wizard afterwards.
    ''' </summary>
    Public Function CreateDashboardDesignerForm() As frmDashboardEdit

        Dim dd As New frmDashboardEdit(New Dashboard())
        dd.WindowState = FormWindowState.Maximized

        Return dd
    End Function
    Private Sub OpenDesigner()
        Dim dd As frmDashboardEdit = CreateDashboardDesignerForm()
        OpenSdiForm(dd)
        ' The data source wizard is queued with BeginInvoke so it opens after the designer window
        ' has been shown.
        dd.BeginInvoke(Sub() dd.DashboardDesigner1.ShowDataSourceWizard())
    End Sub
    Private Sub SetFormServices()
        Dim ml = Services.Logging.MultiLogger.GetCurrentMultiLogger()
        If ml IsNot Nothing Then
            m_OutputLoggerService = Output.CreateLoggerService()
            ml.AddLogger(m_OutputLoggerService)
        End If

        ServiceProviders.Instance.SetProvider(Of Services.UI.IAlertNotfications)(New WinForms.Services.XtraAlertNotificationsService(Me))
        ServiceProviders.Instance.SetProvider(Of Services.Logging.IReportFileSaved)(New WinForms.Services.ReportFileSavedToOutputWiondowService(m_Output))

        ' Ribbon gallery scaling, ribbon icon scaling and bar icon scaling all follow the single
        ' ScaleIcons preference.
        DefaultBarAndDockingController1.Controller.PropertiesRibbon.ScaleGalleryItems = MyAppSettings.CheckPreferencesFlags(MyAppSettings.PreferencesEnum.ScaleIcons)
        DefaultBarAndDockingController1.Controller.PropertiesRibbon.ScaleIcons = DefaultBarAndDockingController1.Controller.PropertiesRibbon.ScaleGalleryItems
        DefaultBarAndDockingController1.Controller.PropertiesBar.ScaleIcons = DefaultBarAndDockingController1.Controller.PropertiesRibbon.ScaleGalleryItems

        ' The baseline sizes are read before ApplyApplicationSettings runs below, so they hold the
        ' unscaled fonts.
        m_DefaultFontSize = DevExpress.XtraEditors.WindowsFormsSettings.DefaultFont.Size
        m_DefaultMenuFontSize = DevExpress.XtraEditors.WindowsFormsSettings.DefaultMenuFont.Size

        ApplyApplicationSettings()

    End Sub
    ''' <summary>
    ''' Runs at startup and again after the Options dialog. New size = base + base × percent / 100:
    ''' a base of 8.25 with 20 percent gives 9.9, and with -10 percent gives 7.425. Family, style,
    ''' unit, charset and vertical flag are copied from the current font.
    ''' </summary>
    Private Sub ApplyApplicationSettings()

        AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.EnableCodeCompletion = MyAppSettings.Options.EnableCodeCompletionInTextEditor

        AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.ChangeTextSizeInPercents = MyAppSettings.Options.ChangeTextSizeInPercents

        Dim f As Font = DevExpress.XtraEditors.WindowsFormsSettings.DefaultFont

        DevExpress.XtraEditors.WindowsFormsSettings.DefaultFont = New Drawing.Font(f.FontFamily, m_DefaultFontSize + m_DefaultFontSize * MyAppSettings.Options.ChangeTextSizeInPercents / 100, f.Style, f.Unit, f.GdiCharSet, f.GdiVerticalFont)
        f = Nothing

        Dim f2 As Font = DevExpress.XtraEditors.WindowsFormsSettings.DefaultMenuFont

        DevExpress.XtraEditors.WindowsFormsSettings.DefaultMenuFont = New Drawing.Font(f2.FontFamily, m_DefaultMenuFontSize + m_DefaultMenuFontSize * MyAppSettings.Options.ChangeTextSizeInPercents / 100, f2.Style, f2.Unit, f2.GdiCharSet, f2.GdiVerticalFont)
        f2 = Nothing

    End Sub
    Public Sub SetTabletMode()

        ' Chooses between two ribbon styles by the TabletMode preference flag; public so it can be
        ' called again when that preference changes.
        If MyAppSettings.CheckPreferencesFlags(MyAppSettings.PreferencesEnum.TabletMode) Then
            RibbonControl1.RibbonStyle = CType(5, DevExpress.XtraBars.Ribbon.RibbonControlStyle)
        Else
            RibbonControl1.RibbonStyle = CType(8, DevExpress.XtraBars.Ribbon.RibbonControlStyle)
        End If
    End Sub

    Private Sub CheckProdutRegistrationOnLoad()
        Try

            If CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct Then
                ' For a registered product the registration ribbon group is visible exactly when
                ' the license type is Trial.
                grpRegistration.Visible = CommonServiceProviders.AppContext.Extensions.License.LicenseType = ILicenseHelpersService.LicenseTypeEnum.Trial
                lnkStaticBuyUpgrade.Caption = CommonServiceProviders.AppContext.Extensions.License.EditionName
                lnkStaticBuyUpgrade.Hint = $"Thank you for using {GlobalProperties.AppContext.ApplicationName}."
                If CommonServiceProviders.AppContext.Extensions.License.LicenseType = ILicenseHelpersService.LicenseTypeEnum.Trial Then
                    lnkStaticBuyUpgrade.Caption += $". <href={GlobalAppProperties.MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.ActivateProduct)}>Activate premium features</href>"
                    lnkStaticBuyUpgrade.Hint += ". Only for private non-commercial use. Some of the features are not available. Click here to order full professional license."
                End If
            Else
                ' Days left = first run date of the last major version + trial period − today: a
                ' first run 10 days ago with a 30-day period gives 20, and the number turns
                ' negative once the period has passed.
                Output.AppendLine($"Free trial expires in {CommonServiceProviders.AppContext.Extensions.DateFirstRun.DateFirstRunLastMajorVersion.AddDays(GlobalProperties.AppContext.Extensions.TrialPeriod).Subtract(Date.Today).Days} days.", Nothing)
                lnkStaticBuyUpgrade.Caption = $"<href={GlobalAppProperties.MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.ActivateProduct)}>Activate premium features</href>"
                lnkStaticBuyUpgrade.Hint = $"Click here to register your copy and support future development of {GlobalProperties.AppContext.ApplicationName}. Use your license key acquired in our On-line Shop to fully unlock the features and remove the offer dialog boxes. Thank you for trying {GlobalProperties.AppContext.ApplicationName} :)"
                lnkStaticBuyUpgrade.Glyph = DevExpress.Images.ImageResourceCache.Default.GetImageById("warning", DevExpress.Utils.Design.ImageSize.Size16x16, DevExpress.Utils.Design.ImageType.Colored)
            End If

            ' The feedback text is appended to the hint in both branches.
            lnkStaticBuyUpgrade.Hint += $" Our goal is to constantly improve our software and services, and your input is essential in this process. We welcome all kinds of feedback - suggestions and complaints help us enhance our software, and compliments keep us motivated. Share your experiences with {GlobalProperties.AppContext.ApplicationName} with your network. Talk about it on Facebook, tweet your thoughts, blog about your experiences, and mention it in relevant conversations. Your support is greatly appreciated."

            lnkStaticBuyUpgrade.Glyph = DevExpress.Images.ImageResourceCache.Default.GetImageById("customer", DevExpress.Utils.Design.ImageSize.Size16x16, DevExpress.Utils.Design.ImageType.Colored)
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleWarningException(ex)
        End Try
    End Sub
    Private Sub NewCustomQuery()
        ' Opens a query window over the "System" log with EVT input and empty source options,
        ' docks it, then loads the query text built from those options.
        Dim qf As New frmEventLogView
        qf.Text = "Custom Query"

        qf.QueryOptions.InputType = "EVT"
        qf.DefaultDashboardName = "DefaultDashboard"
        qf.QueryOptions.DataSourcePath = "System"
        Dim dataSourceOptions As String = ""
        qf.QueryOptions.DataSourceOptions = dataSourceOptions

        OpenMdiForm(qf)
        qf.OpenCustomQuery(qf.QueryOptions.GetQuery)
    End Sub
    Public Sub StartTutorial()
        Try
            ' The guide gets SetLesson as the per-step callback and TutorialFinished as the end
            ' callback; each call restarts it at step 0, and a failure is reported as a warning.
            If m_StepByStepGuide Is Nothing Then
                m_StepByStepGuide = New StepByStepGuide(GlobalAppProperties.MainForm, "Main",
                                                        Sub(i As Integer) SetLesson(i),
                                                        Sub() TutorialFinished(),
                                                        Nothing,
                                                        MyAppSettings.Options.ChangeTextSizeInPercents)
            End If

            m_StepByStepGuide.StartTutorial(0)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleWarningException("Sorry. I can't start the guide.", ex)
        End Try

    End Sub
    Public Sub SetLesson(ByVal index As Integer)
        ' The guide passes a zero-based index, and index + 1 gives the lesson number used by the
        ' cases: index 5 is lesson 6, which selects the Tools page with the flyout above its
        ' group. Each lesson sets the ribbon page, the flyout side and the target element.
        Select Case index + 1

            Case 1, 2, 3
                RibbonControl1.SelectedPage = grpActions.Page
                m_StepByStepGuide.FlyoutLocation = GuideFlyoutLocation.Bottom
                m_StepByStepGuide.TargetElement = grpActions
            Case 4, 5
                RibbonControl1.SelectedPage = RibbonControl1.Pages(0)
                m_StepByStepGuide.FlyoutLocation = GuideFlyoutLocation.Bottom
                m_StepByStepGuide.TargetElement = pnlEventsTree

            Case 6
                RibbonControl1.SelectedPage = grpTools.Page
                m_StepByStepGuide.FlyoutLocation = GuideFlyoutLocation.Top
                m_StepByStepGuide.TargetElement = grpTools
            Case 7
                RibbonControl1.SelectedPage = grpHelp.Page
                m_StepByStepGuide.FlyoutLocation = GuideFlyoutLocation.Bottom
                m_StepByStepGuide.TargetElement = grpHelp
            Case 8
                RibbonControl1.SelectedPage = grpHelp.Page
                m_StepByStepGuide.FlyoutLocation = GuideFlyoutLocation.Top
                m_StepByStepGuide.TargetElement = grpHelp
            Case 9
                RibbonControl1.SelectedPage = grpTools.Page
                m_StepByStepGuide.FlyoutLocation = GuideFlyoutLocation.Top
                m_StepByStepGuide.TargetElement = Ribbon
            Case 10
                ' Lesson 10 points at the registration group when it is visible; otherwise the
                ' page, flyout and target from the previous lesson stay in place.
                If grpRegistration.Visible Then
                    RibbonControl1.SelectedPage = grpRegistration.Page
                    m_StepByStepGuide.FlyoutLocation = GuideFlyoutLocation.Top
                    m_StepByStepGuide.TargetElement = grpRegistration

                End If
            Case 11
                RibbonControl1.SelectedPage = grpTools.Page
                m_StepByStepGuide.FlyoutLocation = GuideFlyoutLocation.Top
                m_StepByStepGuide.TargetElement = grpActions
            Case Else
                ' Indexes above 10 throw, so the guide's step count must stay within the lessons
                ' handled here.
                Throw New ArgumentOutOfRangeException("No lesson at position " & index)
        End Select

    End Sub
    Private Sub TutorialFinished()
        ' Runs a 200-row query against the "System" log, docks the result and hands over to that
        ' window's own tutorial.
        Dim qf As New frmEventLogView
        qf.QueryOptions.DataSourcePath = "System"
        qf.QueryOptions.InputType = "EVT"
        qf.DefaultDashboardName = "DefaultDashboard"
        Dim dataSourceOptions As String = ""
        qf.QueryOptions.DataSourceOptions = dataSourceOptions
        qf.QueryOptions.Limit = 200
        qf.Text = qf.QueryOptions.DataSourcePath
        qf.ExecuteQuery(qf.QueryOptions.GetQuery)

        OpenMdiForm(qf)
        qf.StartTutorial()
    End Sub

    ''' <summary>
    ''' The command key is the item's Tag text when set and the trimmed caption otherwise, so
    ''' renaming an untagged item changes its routing. Keys without a matching case do nothing.
    ''' </summary>
    Private Async Sub RibbonControl1_ItemClick(sender As Object, e As ItemClickEventArgs) Handles RibbonControl1.ItemClick
        Dim title = ""

        Try
            ' Clears the global exception stack before each command; when no service is registered
            ' the null-conditional call does nothing.
            Services.GlobalExcStackReportingException.GlobalExceptionStackService?.Exceptions.Clear()

            If e.Item.Tag IsNot Nothing Then
                title = e.Item.Tag.ToString
            Else
                title = e.Item.Caption.Trim
            End If

            Select Case title
                Case "Register This Copy"
                    Dim frmRegisterProduct As New WinForms.frmRegisterProduct
                    frmRegisterProduct.Owner = Me
                    frmRegisterProduct.ShowDialog()
                Case "EventLogTree"
                    Me.pnlEventsTree.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Visible
                Case "About"
                    Dim frmAbout As New WinForms.frmAbout
                    frmAbout.Owner = Me
                    frmAbout.ShowDialog()
                Case "AlreLor Web Site"
                    AlreLor.Utilities.ShellHelpers.Open(GlobalAppProperties.MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.CompanySite))
                Case "Support Portal"
                    AlreLor.Utilities.ShellHelpers.Open(GlobalAppProperties.MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.KnowledgeBase))
                Case "Other Web Resources"

                Case "Buy Now"
                    AlreLor.Utilities.ShellHelpers.Open(GlobalAppProperties.MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.ActivateProduct))
                Case "Facebook Share"
                    AlreLor.Utilities.ShellHelpers.Open(GlobalAppProperties.MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.FacebookShare))
                Case "Linkedin Share"
                    AlreLor.Utilities.ShellHelpers.Open(GlobalAppProperties.MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.LinkedInShare))
                Case "Tweet"
                    AlreLor.Utilities.ShellHelpers.Open(GlobalAppProperties.MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.TweetFollowUs))
                Case "Please like our Facebook page"
                    AlreLor.Utilities.ShellHelpers.Open(GlobalAppProperties.MarketingHelpers.GetUrl(IMarketingHelperService.MarketingHelperType.LikeOurFacebookPage))
                Case "Options"
                    Dim frmOptions As New frmOptions
                    frmOptions.Owner = Me
                    frmOptions.ShowDialog()
                    ' Font scaling and editor settings are reapplied after the dialog closes,
                    ' whatever result it returned.
                    ApplyApplicationSettings()
                Case "Exit"
                    If CommonServiceProviders.MessageBox.ShowConfirm("Are you really sure that you want to exit this application?", "") Then
                        Application.Exit()
                    End If
                Case "Check for Updates"
                    WinForms.HelpersUI.CheckForUpdates()
                Case "User Interface Help"

                Case "ShowOutputWindow"
                    Me.pnlOutputWindow.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Visible
                Case "Open Data Folder"
                    AlreLor.Utilities.ShellHelpers.Open(CommonServiceProviders.AppContext.UserDocsFolder)
                Case "Open System Logs Folder"
                    AlreLor.Utilities.ShellHelpers.Open(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "System32\winevt\Logs"))
                Case "New Dashboard"
                    OpenDesigner()
                Case "OpenLogFile"
                    ' Awaiting inside the Try lets exceptions from the dialog or the query reach
                    ' the handler below.
                    Await OpenLogFile(Nothing)
                Case "NewQuery"
                    NewCustomQuery()
                Case "Help"
                    ' The help file is looked up relative to the application's startup folder.
                    Process.Start(Path.Combine(Application.StartupPath, "Help\DashboardHelp.chm"))
                Case "Edit Data Connection"
                    EditDataConnection()
                Case "Notes"
                    GlobalProperties.AppForms.AddToNotes(Nothing)
                Case "StepByStepGuide"
                    StartTutorial()
            End Select

        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        Finally
            ' Runs after every command, including failed ones.
            Main.OnApplicationCommandFinished(Me)
        End Try
    End Sub
    Public Async Sub OpenFile(path As String)
        ' Dispatches by extension: dashboard layout files go to the designer, saved dashboard
        ' files to a viewer, all others to OpenLogFile. As an Async Sub it cannot be awaited, so
        ' callers continue once the first Await is reached.
        Dim f = IO.Path.GetExtension(path)
        If f.IsIn({".xls", ".xlsx", ".LplDashboardProps"}, False) Then
            OpenFileInDesigner(path)
            Return

        ElseIf f.IsIn({".EventLogObserver"}, False) Then

            ' Same password retry loop as OpenDashboardFile: the empty password is tried first,
            ' and an empty entry cancels.
            Dim dashboard As EventLogObserverFile = Nothing
            Dim pwd As String = ""
            While True
                Try
                    dashboard = EventLogObserverFile.OpenFile(path, pwd)
                    Exit While
                Catch e As WrongPasswordException
                    pwd = WinForms.InputBox.ShowPasswordBox("Please enter valid password to open this file", "Password protected dashboard")
                    If pwd = "" Then Return
                End Try
            End While

            If dashboard Is Nothing Then Return

            Dim frmDashboard = New frmDashboardView()
            frmDashboard.OpenFile(dashboard)
            OpenMdiForm(frmDashboard)
            Return

        End If

        ' Other extensions go to OpenLogFile with the path preselected; the dialog is still shown
        ' so the user can confirm or change the filter.
        Await OpenLogFile(path)

    End Sub
    ''' <summary>
    ''' Picks one or more files, maps the chosen filter to the query input type and options, runs
    ''' the query and docks the result window. The working indicator is stopped in Finally, which
    ''' also covers the early returns for filters 8 and 9.
    ''' </summary>
    Private Async Function OpenLogFile(Optional path As String = Nothing) As System.Threading.Tasks.Task
        ' Create an OpenFileDialog instance
        Using logFileDialog As New OpenFileDialog()
        logFileDialog.DefaultExt = "*" & DevExpress.XtraReports.Configuration.Settings.Default.StorageOptions.Extension
        logFileDialog.FileName = path
        ' Several files of one type are combined into a single data source.
        logFileDialog.Multiselect = True

        logFileDialog.AddExtension = True

        ' Set properties for the dialog
        logFileDialog.Filter = "Event log file parsed with standard Windows engine (*.evtx)|*.evtx|EvtxECmd - event log file parsed with EvtxECmd engine (*.evtx)|*.evtx|Comma Separated File (*.csv)|*.csv|Tab Separated File (*.tsv)|*.tsv|Comma Separated File without headers (*.*)|*.*|Tab Separated File without headers  (*.*)|*.*|W3C log file (IIS, FTP, Apache, ISA, Exchange, SMTP, MediaSvc, etc.) (*.*)|*.*|Custom query (*.sql)|*.sql" &
            String.Format("|Saved dashboard data (*.{0})|*.{1}", "EventLogObserver", "EventLogObserver") &
            "|All files - read text lines (*.*)|*.*"

        ' Set the filter index for the file selected
        Dim fltf As Integer = 1

        Try
            ' The last used filter index comes from application state; a failed read keeps 1.
            fltf = CommonServiceProviders.ApplicationState.GetValue(Of Integer)("OpenLogFile_SelectedFilterIndex", 1)
        Catch ex As Exception

        End Try

        ' A supplied path overrides the remembered filter by its extension, following the filter
        ' order (1-based): ".log" selects 7, the W3C entry, and an unknown extension selects 10,
        ' the plain text-lines entry.
        If Not String.IsNullOrWhiteSpace(path) Then
            Select Case IO.Path.GetExtension(path).ToLower
                Case ".evtx"
                    fltf = 1
                Case ".csv"
                    fltf = 3
                Case ".tsv"
                    fltf = 4
                Case ".log"
                    fltf = 7
                Case ".sql"
                    fltf = 8
                Case ".eventlogobserver"
                    fltf = 9
                Case Else
                    fltf = 10
            End Select
        End If

        logFileDialog.FilterIndex = fltf

        ' Show the dialog and get the result
        Dim result As DialogResult = logFileDialog.ShowDialog()

        ' If the user clicks OK, remember the selected filter and open the selected files
        If result = DialogResult.OK Then
            Try
                ' The filter is remembered only after OK; a failed write is ignored.
                CommonServiceProviders.ApplicationState.SetValue("OpenLogFile_SelectedFilterIndex", logFileDialog.FilterIndex)
            Catch ex As Exception

            End Try
        Else
            ' Cancel returns before the working indicator starts.
            Return
        End If

        Try

            WorkingIndicator.Current.StartAnimation(Me)

            ' Paths that contain a space are quoted before joining: C:\a.evtx and C:\My
            ' Logs\b.evtx become C:\a.evtx, "C:\My Logs\b.evtx".
            Dim filesGroup = String.Join(", ", logFileDialog.FileNames.Select(Function(x) If(x?.IndexOf(" ") >= 0, $"""{x}""", x)))

            Dim frm = New frmEventLogView()

            Dim exportFileName = String.Join(", ", logFileDialog.FileNames.Select(Function(x) IO.Path.GetFileName(x)))
            ' The window title lists the file names without folders, truncated to 80 characters.
            exportFileName = StringHelpers.TruncateForDisplay(exportFileName, 80, True)
            frm.Text = exportFileName

            ' FilterIndex now holds the filter the user finally chose, not necessarily the preset
            ' one.
            If (logFileDialog.FilterIndex = 1) Then

                frm.QueryOptions.InputType = "EVT"

                frm.DefaultDashboardName = "DefaultDashboard"
                frm.QueryOptions.DataSourcePath = filesGroup

                Dim dataSourceOptions As String = ""
                frm.QueryOptions.DataSourceOptions = dataSourceOptions

            ElseIf logFileDialog.FilterIndex = 2 Then

                ' This input type needs a maps folder; an empty setting is replaced by a default
                ' under the user documents folder and saved to the options.
                If String.IsNullOrWhiteSpace(MyAppSettings.Options.EvtxECmdMapsFolder) Then
                    MyAppSettings.Options.EvtxECmdMapsFolder = IO.Path.Combine(CommonServiceProviders.AppContext.UserDocsFolder, "EvtxECmd\Maps")
                End If

                frm.QueryOptions.InputType = "EVTXECMD"
                ' For this input the event type comes from the "Level" field.
                frm.QueryOptions.EventTypeFieldName = "Level"

                frm.DefaultDashboardName = "EvtxECmdDefaultDahboard"
                frm.QueryOptions.DataSourcePath = filesGroup

                Dim dataSourceOptions As String = ""
                frm.QueryOptions.DataSourceOptions = dataSourceOptions

            ElseIf logFileDialog.FilterIndex = 3 Then

                frm.QueryOptions.InputType = "CSV"
                frm.QueryOptions.DataSourcePath = filesGroup

                ' Filters 3 to 6 differ only in CSV or TSV input and whether the first row is a
                ' header.
                Dim dataSourceOptions As String = "-DelimiterOptions.HasHeaderRow:TRUE"
                frm.QueryOptions.DataSourceOptions = dataSourceOptions
            ElseIf logFileDialog.FilterIndex = 4 Then

                frm.QueryOptions.InputType = "TSV"
                frm.QueryOptions.DataSourcePath = filesGroup

                Dim dataSourceOptions As String = "-DelimiterOptions.HasHeaderRow:TRUE"
                frm.QueryOptions.DataSourceOptions = dataSourceOptions
            ElseIf logFileDialog.FilterIndex = 5 Then

                frm.QueryOptions.InputType = "CSV"
                frm.QueryOptions.DataSourcePath = filesGroup

                Dim dataSourceOptions As String = "-DelimiterOptions.HasHeaderRow:FALSE"
                frm.QueryOptions.DataSourceOptions = dataSourceOptions
            ElseIf logFileDialog.FilterIndex = 6 Then

                frm.QueryOptions.InputType = "TSV"
                frm.QueryOptions.DataSourcePath = filesGroup

                Dim dataSourceOptions As String = "-DelimiterOptions.HasHeaderRow:FALSE"
                frm.QueryOptions.DataSourceOptions = dataSourceOptions
            ElseIf logFileDialog.FilterIndex = 7 Then

                frm.QueryOptions.InputType = "W3C"
                frm.QueryOptions.DataSourcePath = filesGroup

                Dim dataSourceOptions As String = ""

                ' Only the first line returned for the first selected file is inspected: if it
                ' contains a tab, the tab delimiter option is set; if the file cannot be read, the
                ' options stay empty.
                Try
                    Using stream = InputOutput.StreamFactory.GetStream(logFileDialog.FileName)
                        Using reader = New InputOutput.AdvancedTextReader(stream, New InputOutput.AdvancedTextReaderOptions With {.StartOfLineComment = "#"})

                            Dim l = reader.ReadLine()

                            If Not String.IsNullOrWhiteSpace(l) Then
                                If l.Contains(vbTab) Then
                                    dataSourceOptions = "-DelimiterOptions.DelimiterCharacter:tab"
                                End If
                            End If
                        End Using
                    End Using
                Catch Ex As Exception

                End Try

                frm.QueryOptions.DataSourceOptions = dataSourceOptions
            ElseIf logFileDialog.FilterIndex = 8 Then

                ' The window is docked before the script loads, and the method returns without
                ' running ExecuteQuery.
                frm.QueryOptions.InputType = ""

                OpenMdiForm(frm)

                If logFileDialog.FileNames.Length = 1 Then
                    frm.OpenCustomQueryFile(logFileDialog.FileNames(0))
                Else
                    ' Several scripts are combined, each preceded by "-- <path>" and followed by
                    ' GO: a.sql and b.sql give "-- a.sql", a's text, "GO", "-- b.sql", b's text,
                    ' "GO".
                    Dim sb As New StringBuilder()

                    For Each fileName As String In logFileDialog.FileNames
                        Dim script = System.IO.File.ReadAllText(fileName)
                        If logFileDialog.FileNames.Length > 0 Then
                            sb.AppendLine($"-- {fileName}")
                        End If
                        sb.Append(script)
                        If logFileDialog.FileNames.Length > 0 Then
                            sb.AppendLine("GO")
                        End If
                    Next

                    frm.OpenCustomQuery(sb.ToString)
                End If

                Return

            ElseIf logFileDialog.FilterIndex = 9 Then

                ' Saved dashboard data goes to OpenFile using the first selected file, and the
                ' window created above is not used.
                OpenFile(logFileDialog.FileName)
                Return

            Else
                ' Any other filter reads plain text: the regular expression puts each whole line
                ' into the named group Text.
                frm.QueryOptions.InputType = "RegEx"

                Dim dataSourceOptions As String = "-RegularExpression:(?<Text>.*)"
                frm.QueryOptions.DataSourcePath = filesGroup
                frm.QueryOptions.DataSourceOptions = dataSourceOptions
            End If

            ' The row limit comes from the DefaultLimit option.
            frm.QueryOptions.Limit = MyAppSettings.Options.DefaultLimit

            ' The query is awaited before docking, so the window appears with its results; if the
            ' query throws, the window is never docked.
            Await frm.ExecuteQuery(frm.QueryOptions.GetQuery)

            OpenMdiForm(frm)

        Finally
            WorkingIndicator.Current.StopAnimation()
        End Try
        End Using

    End Function

End Class
