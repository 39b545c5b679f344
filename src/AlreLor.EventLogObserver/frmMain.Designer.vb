Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraBars.Docking2010.Views.Tabbed
Imports DevExpress.XtraBars.Ribbon
Imports AlreLor.WinForms

Partial Class frmMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim grpGenerateEvents As RibbonPageGroup
        Dim BarButtonItem15 As BarButtonItem
        Dim BarButtonItem14 As BarButtonItem
        Dim BarButtonItem2 As BarButtonItem
        Dim BarButtonItem3 As BarButtonItem
        Dim BarButtonItem4 As BarButtonItem
        Dim BarButtonItem6 As BarButtonItem
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Dim BarButtonItem10 As BarButtonItem
        Dim BarButtonItem12 As BarButtonItem
        Dim BarButtonItem13 As BarButtonItem
        Dim BarButtonItem26 As BarButtonItem
        Dim BarButtonItem40 As BarButtonItem
        Dim BarDockingMenuItem1 As BarDockingMenuItem
        Dim BarButtonItem32 As BarButtonItem
        Dim RibbonPage1 As RibbonPage
        Dim BarButtonItem11 As BarButtonItem
        Dim BarButtonItem22 As BarButtonItem
        Dim superToolTip1 As SuperToolTip = New SuperToolTip()
        Dim toolTipItem1 As ToolTipItem = New ToolTipItem()
        Dim RibbonPage2 As RibbonPage
        Dim btnHelp As BarButtonItem
        Dim BarButtonItem18 As BarButtonItem
        Dim RibbonPageGroup2 As RibbonPageGroup
        Dim BarButtonItem31 As BarButtonItem
        Dim BarButtonItem17 As BarButtonItem
        Me.BarButtonItem5 = New DevExpress.XtraBars.BarButtonItem()
        Me.grpActions = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.grpTools = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.btnShowHideOutputWindow = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem9 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem16 = New DevExpress.XtraBars.BarButtonItem()
        Me.grpHelp = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.grpRegistration = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.btnBuyNow = New DevExpress.XtraBars.BarButtonItem()
        Me.grpOnTheWeb = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.btnNew = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem8 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem7 = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.ApplicationMenu1 = New DevExpress.XtraBars.Ribbon.ApplicationMenu(Me.components)
        Me.btnTest = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem28 = New DevExpress.XtraBars.BarButtonItem()
        Me.galMenuSkins = New DevExpress.XtraBars.RibbonGalleryBarItem()
        Me.galPalleteSkins = New DevExpress.XtraBars.RibbonGalleryBarItem()
        Me.BarButtonItem29 = New DevExpress.XtraBars.BarButtonItem()
        Me.SharedImageCollection1 = New DevExpress.Utils.SharedImageCollection(Me.components)
        Me.lnkStaticBuyUpgrade = New DevExpress.XtraBars.BarStaticItem()
        Me.imgList = New System.Windows.Forms.ImageList(Me.components)
        Me.DockManager1 = New DevExpress.XtraBars.Docking.DockManager(Me.components)
        Me.pnlOutputWindow = New DevExpress.XtraBars.Docking.DockPanel()
        Me.ControlContainer1 = New DevExpress.XtraBars.Docking.ControlContainer()
        Me.m_Output = New AlreLor.WinForms.ucOutputWindow()
        Me.pnlPreview = New DevExpress.XtraBars.Docking.DockPanel()
        Me.ControlContainer2 = New DevExpress.XtraBars.Docking.ControlContainer()
        Me.UcPreviewView1 = New AlreLor.WinForms.ucPreviewView()
        Me.pnlProperties = New DevExpress.XtraBars.Docking.DockPanel()
        Me.DockPanel1_Container = New DevExpress.XtraBars.Docking.ControlContainer()
        Me.grdProperties = New AlreLor.WinForms.ucPropertyGrid()
        Me.pnlEventsTree = New DevExpress.XtraBars.Docking.DockPanel()
        Me.ControlContainer3 = New DevExpress.XtraBars.Docking.ControlContainer()
        Me.UcComputerEventLogsTreeBrowser1 = New AlreLor.EventLogObserver.FilesTreeBrowser.ucComputerEventLogsTreeBrowser()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPageGroup5 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPageGroup6 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.DocumentManager1 = New DevExpress.XtraBars.Docking2010.DocumentManager(Me.components)
        Me.TabbedView1 = New DevExpress.XtraBars.Docking2010.Views.Tabbed.TabbedView(Me.components)
        Me.DefaultBarAndDockingController1 = New DevExpress.XtraBars.DefaultBarAndDockingController(Me.components)
        grpGenerateEvents = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        BarButtonItem15 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem14 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem2 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem3 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem4 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem6 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem10 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem12 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem13 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem26 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem40 = New DevExpress.XtraBars.BarButtonItem()
        BarDockingMenuItem1 = New DevExpress.XtraBars.BarDockingMenuItem()
        BarButtonItem32 = New DevExpress.XtraBars.BarButtonItem()
        RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        BarButtonItem11 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem22 = New DevExpress.XtraBars.BarButtonItem()
        RibbonPage2 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        btnHelp = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem18 = New DevExpress.XtraBars.BarButtonItem()
        RibbonPageGroup2 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        BarButtonItem31 = New DevExpress.XtraBars.BarButtonItem()
        BarButtonItem17 = New DevExpress.XtraBars.BarButtonItem()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ApplicationMenu1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SharedImageCollection1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SharedImageCollection1.ImageSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DockManager1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlOutputWindow.SuspendLayout()
        Me.ControlContainer1.SuspendLayout()
        Me.pnlPreview.SuspendLayout()
        Me.ControlContainer2.SuspendLayout()
        Me.pnlProperties.SuspendLayout()
        Me.DockPanel1_Container.SuspendLayout()
        Me.pnlEventsTree.SuspendLayout()
        Me.ControlContainer3.SuspendLayout()
        CType(Me.DocumentManager1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TabbedView1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DefaultBarAndDockingController1.Controller, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpGenerateEvents
        '
        grpGenerateEvents.ItemLinks.Add(Me.BarButtonItem5, True)
        grpGenerateEvents.ItemLinks.Add(BarButtonItem15)
        grpGenerateEvents.Name = "RibbonPageGroup4"
        grpGenerateEvents.Visible = False
        '
        'BarButtonItem5
        '
        Me.BarButtonItem5.Caption = "New Dashboard"
        Me.BarButtonItem5.Id = 1
        Me.BarButtonItem5.ImageOptions.Image = My.Resources.Resources.design_16x16
        Me.BarButtonItem5.ImageOptions.LargeImage = My.Resources.Resources.design_32x32
        Me.BarButtonItem5.Name = "BarButtonItem5"
        Me.BarButtonItem5.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Me.BarButtonItem5.Tag = "New Dashboard"
        '
        'BarButtonItem15
        '
        BarButtonItem15.Caption = "Open Dashboard File"
        BarButtonItem15.Id = 28
        BarButtonItem15.ImageOptions.Image = My.Resources.Resources.open_16x16
        BarButtonItem15.ImageOptions.LargeImage = My.Resources.Resources.open_32x32
        BarButtonItem15.Name = "BarButtonItem15"
        BarButtonItem15.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        BarButtonItem15.Tag = "Open"
        '
        'BarButtonItem14
        '
        BarButtonItem14.Caption = "Open Log File"
        BarButtonItem14.Id = 4
        BarButtonItem14.ImageOptions.Image = My.Resources.Resources.open_16x161
        BarButtonItem14.ImageOptions.LargeImage = My.Resources.Resources.open_32x321
        BarButtonItem14.Name = "BarButtonItem14"
        BarButtonItem14.Tag = "OpenLogFile"
        '
        'BarButtonItem2
        '
        BarButtonItem2.Caption = "About "
        BarButtonItem2.Id = 7
        BarButtonItem2.ImageOptions.Image = My.Resources.Resources.info_16x16
        BarButtonItem2.ImageOptions.LargeImage = My.Resources.Resources.info_32x32
        BarButtonItem2.Name = "BarButtonItem2"
        BarButtonItem2.Tag = "About"
        '
        'BarButtonItem3
        '
        BarButtonItem3.Caption = "Check for Updates"
        BarButtonItem3.Id = 8
        BarButtonItem3.ImageOptions.Image = My.Resources.Resources.packageproduct_16x16
        BarButtonItem3.ImageOptions.LargeImage = My.Resources.Resources.packageproduct_32x32
        BarButtonItem3.Name = "BarButtonItem3"
        '
        'BarButtonItem4
        '
        BarButtonItem4.Caption = "Go to the web site"
        BarButtonItem4.Id = 10
        BarButtonItem4.ImageOptions.Image = My.Resources.Resources.LogoIcon
        BarButtonItem4.ImageOptions.LargeImage = My.Resources.Resources.LogoIcon
        BarButtonItem4.Name = "BarButtonItem4"
        BarButtonItem4.Tag = "AlreLor Web Site"
        '
        'BarButtonItem6
        '
        BarButtonItem6.Caption = "Share With Your Friends"
        BarButtonItem6.Id = 12
        BarButtonItem6.ImageOptions.LargeImage = CType(resources.GetObject("BarButtonItem6.ImageOptions.LargeImage"), System.Drawing.Image)
        BarButtonItem6.Name = "BarButtonItem6"
        BarButtonItem6.Tag = "Facebook Share"
        '
        'BarButtonItem10
        '
        BarButtonItem10.Caption = "Tweet"
        BarButtonItem10.Id = 16
        BarButtonItem10.ImageOptions.LargeImage = CType(resources.GetObject("BarButtonItem10.ImageOptions.LargeImage"), System.Drawing.Image)
        BarButtonItem10.Name = "BarButtonItem10"
        '
        'BarButtonItem12
        '
        BarButtonItem12.Caption = "Knowledge Base"
        BarButtonItem12.Id = 18
        BarButtonItem12.ImageOptions.Image = My.Resources.Resources.content_16x161
        BarButtonItem12.ImageOptions.LargeImage = My.Resources.Resources.content_32x321
        BarButtonItem12.Name = "BarButtonItem12"
        BarButtonItem12.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInCustomizing
        '
        'BarButtonItem13
        '
        BarButtonItem13.Caption = "Give Feedback"
        BarButtonItem13.Id = 19
        BarButtonItem13.ImageOptions.Image = My.Resources.Resources.suggestion_16x16
        BarButtonItem13.ImageOptions.LargeImage = My.Resources.Resources.suggestion_32x32
        BarButtonItem13.Name = "BarButtonItem13"
        BarButtonItem13.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInCustomizing
        '
        'BarButtonItem26
        '
        BarButtonItem26.Caption = "Share on LinkedIn"
        BarButtonItem26.Id = 41
        BarButtonItem26.ImageOptions.LargeImage = CType(resources.GetObject("BarButtonItem1.ImageOptions.LargeImage"), System.Drawing.Image)
        BarButtonItem26.Name = "BarButtonItem1"
        BarButtonItem26.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        BarButtonItem26.Tag = "Linkedin Share"
        '
        'BarButtonItem40
        '
        BarButtonItem40.Caption = "Register This Copy"
        BarButtonItem40.Id = 43
        BarButtonItem40.ImageOptions.Image = My.Resources.Resources.customer_16x16
        BarButtonItem40.ImageOptions.LargeImage = My.Resources.Resources.customer_32x32
        BarButtonItem40.Name = "BarButtonItem23"
        BarButtonItem40.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        BarButtonItem40.Tag = "Register This Copy"
        '
        'BarDockingMenuItem1
        '
        BarDockingMenuItem1.Caption = "MDI Windows"
        BarDockingMenuItem1.Id = 47
        BarDockingMenuItem1.ImageOptions.Image = My.Resources.Resources.windows_16x16
        BarDockingMenuItem1.ImageOptions.LargeImage = My.Resources.Resources.windows_32x32
        BarDockingMenuItem1.Name = "BarDockingMenuItem1"
        '
        'BarButtonItem32
        '
        BarButtonItem32.Caption = "Please like our Facebook page"
        BarButtonItem32.CategoryGuid = New System.Guid("6ffddb2b-9015-4d97-a4c1-91613e0ef537")
        BarButtonItem32.Id = 92
        BarButtonItem32.ImageOptions.LargeImage = CType(resources.GetObject("BarButtonItem32.ImageOptions.LargeImage"), System.Drawing.Image)
        BarButtonItem32.Name = "BarButtonItem32"
        BarButtonItem32.Tag = "Please like our Facebook page"
        '
        'RibbonPage1
        '
        RibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.grpActions, grpGenerateEvents, Me.grpTools})
        RibbonPage1.ImageOptions.Image = My.Resources.Resources.home_16x16
        RibbonPage1.MergeOrder = 0
        RibbonPage1.Name = "RibbonPage1"
        RibbonPage1.Text = "Home"
        '
        'grpActions
        '
        Me.grpActions.ItemLinks.Add(BarButtonItem14)
        Me.grpActions.ItemLinks.Add(BarButtonItem11)
        Me.grpActions.Name = "grpActions"
        Me.grpActions.Text = "Event Log Observer"
        '
        'BarButtonItem11
        '
        BarButtonItem11.Caption = "Windows Event Logs"
        BarButtonItem11.Id = 3
        BarButtonItem11.ImageOptions.Image = My.Resources.Resources.autoexpand_16x16
        BarButtonItem11.ImageOptions.LargeImage = My.Resources.Resources.autoexpand_32x32
        BarButtonItem11.Name = "BarButtonItem11"
        BarButtonItem11.Tag = "EventLogTree"
        '
        'grpTools
        '
        Me.grpTools.ItemLinks.Add(Me.btnShowHideOutputWindow, True)
        Me.grpTools.ItemLinks.Add(Me.BarButtonItem9)
        Me.grpTools.ItemLinks.Add(Me.BarButtonItem16)
        Me.grpTools.ItemLinks.Add(BarButtonItem22)
        Me.grpTools.ItemLinks.Add(New DevExpress.XtraBars.BarButtonItem(Me.RibbonControl1.Manager, "Edit Data Connection"))
        Me.grpTools.Name = "grpTools"
        Me.grpTools.Text = "Tools"
        '
        'btnShowHideOutputWindow
        '
        Me.btnShowHideOutputWindow.Caption = "Show Output Window"
        Me.btnShowHideOutputWindow.CategoryGuid = New System.Guid("6ffddb2b-9015-4d97-a4c1-91613e0ef537")
        Me.btnShowHideOutputWindow.Id = 55
        Me.btnShowHideOutputWindow.ImageOptions.Image = My.Resources.Resources.bugreport_16x16
        Me.btnShowHideOutputWindow.ImageOptions.LargeImage = My.Resources.Resources.bugreport_32x32
        Me.btnShowHideOutputWindow.Name = "btnShowHideOutputWindow"
        Me.btnShowHideOutputWindow.Tag = "ShowOutputWindow"
        '
        'BarButtonItem9
        '
        Me.BarButtonItem9.Caption = "Notes"
        Me.BarButtonItem9.Id = 2
        Me.BarButtonItem9.ImageOptions.Image = My.Resources.Resources.notes_16x16
        Me.BarButtonItem9.ImageOptions.LargeImage = My.Resources.Resources.notes_32x32
        Me.BarButtonItem9.Name = "BarButtonItem9"
        '
        'BarButtonItem16
        '
        Me.BarButtonItem16.Caption = "Open System Logs Folder"
        Me.BarButtonItem16.Id = 5
        Me.BarButtonItem16.ImageOptions.Image = My.Resources.Resources.opendoc_16x161
        Me.BarButtonItem16.ImageOptions.LargeImage = My.Resources.Resources.opendoc_32x321
        Me.BarButtonItem16.Name = "BarButtonItem16"
        Me.BarButtonItem16.Tag = "Open System Logs Folder"
        '
        'BarButtonItem22
        '
        BarButtonItem22.Caption = "Open App Data Folder"
        BarButtonItem22.Id = 116
        BarButtonItem22.ImageOptions.Image = My.Resources.Resources.opendoc_16x16
        BarButtonItem22.ImageOptions.LargeImage = My.Resources.Resources.opendoc_32x32
        BarButtonItem22.Name = "BarButtonItem22"
        toolTipItem1.Text = "Folder where data files are located. By default this folder is located in My Docume" & "nts"
        superToolTip1.Items.Add(toolTipItem1)
        BarButtonItem22.SuperTip = superToolTip1
        BarButtonItem22.Tag = "Open Data Folder"
        '
        'RibbonPage2
        '
        RibbonPage2.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.grpHelp, Me.grpRegistration, RibbonPageGroup2, Me.grpOnTheWeb})
        RibbonPage2.ImageOptions.Image = My.Resources.Resources.question_16x16
        RibbonPage2.MergeOrder = 1000000
        RibbonPage2.Name = "RibbonPage2"
        RibbonPage2.Text = "Help"
        '
        'grpHelp
        '
        Me.grpHelp.ItemLinks.Add(BarButtonItem2)
        Me.grpHelp.ItemLinks.Add(btnHelp)
        Me.grpHelp.ItemLinks.Add(BarButtonItem18, True)
        Me.grpHelp.ItemLinks.Add(BarButtonItem3, True)
        Me.grpHelp.Name = "grpHelp"
        Me.grpHelp.Text = "App Info and Updates"
        '
        'btnHelp
        '
        btnHelp.Id = 4
        btnHelp.ImageOptions.Image = My.Resources.Resources.index_16x16
        btnHelp.ImageOptions.LargeImage = My.Resources.Resources.index_32x32
        btnHelp.Name = "btnHelp"
        btnHelp.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        btnHelp.Tag = "Help"
        btnHelp.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInCustomizing
        '
        'BarButtonItem18
        '
        BarButtonItem18.Caption = "Step by step tutorial"
        BarButtonItem18.Id = 3
        BarButtonItem18.ImageOptions.Image = My.Resources.Resources.walking_16x16
        BarButtonItem18.ImageOptions.LargeImage = My.Resources.Resources.walking_32x32
        BarButtonItem18.Name = "BarButtonItem18"
        BarButtonItem18.Tag = "StepByStepGuide"
        '
        'grpRegistration
        '
        Me.grpRegistration.ItemLinks.Add(Me.btnBuyNow)
        Me.grpRegistration.ItemLinks.Add(BarButtonItem40)
        Me.grpRegistration.Name = "grpRegistration"
        Me.grpRegistration.Text = "Registration"
        '
        'btnBuyNow
        '
        Me.btnBuyNow.Caption = "Buy Now"
        Me.btnBuyNow.Id = 42
        Me.btnBuyNow.ImageOptions.Image = My.Resources.Resources.buy_16x16
        Me.btnBuyNow.ImageOptions.LargeImage = My.Resources.Resources.buy_32x32
        Me.btnBuyNow.Name = "btnBuyNow"
        Me.btnBuyNow.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        Me.btnBuyNow.Tag = "Buy Now"
        '
        'RibbonPageGroup2
        '
        RibbonPageGroup2.ItemLinks.Add(BarButtonItem12, True)
        RibbonPageGroup2.ItemLinks.Add(BarButtonItem13)
        RibbonPageGroup2.Name = "RibbonPageGroup2"
        RibbonPageGroup2.Text = "On the Web"
        RibbonPageGroup2.Visible = False
        '
        'grpOnTheWeb
        '
        Me.grpOnTheWeb.ItemLinks.Add(BarButtonItem4, True)
        Me.grpOnTheWeb.ItemLinks.Add(BarButtonItem10, True)
        Me.grpOnTheWeb.ItemLinks.Add(BarButtonItem6)
        Me.grpOnTheWeb.ItemLinks.Add(BarButtonItem26)
        Me.grpOnTheWeb.ItemLinks.Add(BarButtonItem32, True)
        Me.grpOnTheWeb.Name = "grpOnTheWeb"
        Me.grpOnTheWeb.Text = "Please help us to tell the world about "
        Me.grpOnTheWeb.Visible = False
        '
        'BarButtonItem31
        '
        BarButtonItem31.Caption = "Share With Your Friends"
        BarButtonItem31.Id = 12
        BarButtonItem31.ImageOptions.LargeImage = CType(resources.GetObject("BarButtonItem31.ImageOptions.LargeImage"), System.Drawing.Image)
        BarButtonItem31.Name = "BarButtonItem31"
        BarButtonItem31.Tag = "Facebook Share"
        '
        'BarButtonItem17
        '
        BarButtonItem17.Caption = "New custom query"
        BarButtonItem17.Id = 2
        BarButtonItem17.ImageOptions.Image = My.Resources.Resources.scripts_16x16
        BarButtonItem17.ImageOptions.LargeImage = My.Resources.Resources.scripts_32x32
        BarButtonItem17.Name = "BarButtonItem17"
        BarButtonItem17.Tag = "NewQuery"
        '
        'btnNew
        '
        Me.btnNew.Caption = "New Dashboard"
        Me.btnNew.Id = 27
        Me.btnNew.ImageOptions.Image = CType(resources.GetObject("btnNew.ImageOptions.Image"), System.Drawing.Image)
        Me.btnNew.Name = "btnNew"
        Me.btnNew.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        Me.btnNew.Tag = "NewReport"
        '
        'BarButtonItem8
        '
        Me.BarButtonItem8.Caption = "Open"
        Me.BarButtonItem8.Id = 3
        Me.BarButtonItem8.ImageOptions.Image = CType(resources.GetObject("BarButtonItem8.ImageOptions.Image"), System.Drawing.Image)
        Me.BarButtonItem8.Name = "BarButtonItem8"
        Me.BarButtonItem8.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Me.BarButtonItem8.Tag = "View Report"
        '
        'BarButtonItem7
        '
        Me.BarButtonItem7.Caption = "New Report via Wizard..."
        Me.BarButtonItem7.Id = 2
        Me.BarButtonItem7.ImageOptions.Image = CType(resources.GetObject("BarButtonItem7.ImageOptions.Image"), System.Drawing.Image)
        Me.BarButtonItem7.Name = "BarButtonItem7"
        Me.BarButtonItem7.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Me.BarButtonItem7.Tag = "NewReportWizard"
        '
        'RibbonControl1
        '
        Me.RibbonControl1.ApplicationButtonDropDownControl = Me.ApplicationMenu1
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Images = Me.SharedImageCollection1
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.RibbonControl1.SearchEditItem, BarButtonItem2, BarButtonItem3, BarButtonItem4, BarButtonItem6, BarButtonItem10, BarButtonItem12, BarButtonItem13, Me.btnNew, BarButtonItem15, Me.btnTest, BarButtonItem26, Me.btnBuyNow, BarButtonItem40, BarDockingMenuItem1, Me.BarButtonItem28, Me.BarButtonItem29, Me.btnShowHideOutputWindow, Me.galMenuSkins, BarButtonItem32, BarButtonItem22, Me.BarButtonItem5, Me.BarButtonItem7, Me.BarButtonItem8, btnHelp, Me.lnkStaticBuyUpgrade, Me.BarButtonItem9, BarButtonItem11, BarButtonItem14, Me.BarButtonItem16, Me.galPalleteSkins, BarButtonItem17, BarButtonItem18})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 4
        Me.RibbonControl1.MdiMergeStyle = CType(1, DevExpress.XtraBars.Ribbon.RibbonMdiMergeStyle)
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.PageHeaderItemLinks.Add(Me.lnkStaticBuyUpgrade)
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {RibbonPage1, RibbonPage2})
        Me.RibbonControl1.QuickToolbarItemLinks.Add(BarDockingMenuItem1, True)
        Me.RibbonControl1.QuickToolbarItemLinks.Add(Me.btnShowHideOutputWindow)
        Me.RibbonControl1.RibbonStyle = CType(3, DevExpress.XtraBars.Ribbon.RibbonControlStyle)
        Me.RibbonControl1.ShowApplicationButton = DevExpress.Utils.DefaultBoolean.[True]
        Me.RibbonControl1.Size = New System.Drawing.Size(1154, 167)
        '
        'ApplicationMenu1
        '
        Me.ApplicationMenu1.ItemLinks.Add(Me.btnTest)
        Me.ApplicationMenu1.ItemLinks.Add(BarButtonItem14, True)
        Me.ApplicationMenu1.ItemLinks.Add(BarButtonItem17)
        Me.ApplicationMenu1.ItemLinks.Add(Me.BarButtonItem28, True)
        Me.ApplicationMenu1.ItemLinks.Add(Me.galMenuSkins)
        Me.ApplicationMenu1.ItemLinks.Add(Me.galPalleteSkins)
        Me.ApplicationMenu1.ItemLinks.Add(BarButtonItem2, True)
        Me.ApplicationMenu1.ItemLinks.Add(Me.BarButtonItem29, True)
        Me.ApplicationMenu1.Name = "ApplicationMenu1"
        Me.ApplicationMenu1.Ribbon = Me.RibbonControl1
        '
        'btnTest
        '
        Me.btnTest.Caption = "TEST"
        Me.btnTest.Id = 40
        Me.btnTest.ImageOptions.Image = My.Resources.Resources.LogoIcon
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Tag = "Test"
        '
        'BarButtonItem28
        '
        Me.BarButtonItem28.Caption = "Settings..."
        Me.BarButtonItem28.Id = 53
        Me.BarButtonItem28.ImageOptions.Image = My.Resources.Resources.technology_16x16
        Me.BarButtonItem28.ImageOptions.LargeImage = My.Resources.Resources.technology_32x32
        Me.BarButtonItem28.Name = "BarButtonItem28"
        Me.BarButtonItem28.Tag = "Options"
        '
        'galMenuSkins
        '
        Me.galMenuSkins.Caption = "Look & Feel"
        Me.galMenuSkins.CategoryGuid = New System.Guid("6ffddb2b-9015-4d97-a4c1-91613e0ef537")
        Me.galMenuSkins.Id = 59
        Me.galMenuSkins.Name = "galMenuSkins"
        '
        'galPalleteSkins
        '
        Me.galPalleteSkins.Enabled = False
        Me.galPalleteSkins.Id = 1
        Me.galPalleteSkins.Name = "galPalleteSkins"
        '
        'BarButtonItem29
        '
        Me.BarButtonItem29.Caption = "Exit"
        Me.BarButtonItem29.Id = 54
        Me.BarButtonItem29.ImageOptions.Image = My.Resources.Resources.close_16x16
        Me.BarButtonItem29.ImageOptions.LargeImage = My.Resources.Resources.close_32x32
        Me.BarButtonItem29.Name = "BarButtonItem29"
        Me.BarButtonItem29.Tag = "Exit"
        '
        'SharedImageCollection1
        '
        Me.SharedImageCollection1.ImageSource.ImageStream = CType(resources.GetObject("SharedImageCollection1.ImageSource.ImageStream"), DevExpress.Utils.ImageCollectionStreamer)
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(0, "info_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(1, "1466521249_hdd_mount.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(2, "open_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(3, "article_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(4, "new_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(5, "textbox_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(6, "copy_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(7, "customization_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(8, "cut_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(9, "delete_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(10, "renamedatasource_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(11, "paste_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(12, "1466524284_gnome-dev-computer.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(13, "home_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(14, "refresh2_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(15, "documentmap_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(16, "treeview_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(17, "apply_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(18, "cancel_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(19, "edit_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(20, "add_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(21, "database_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(22, "deletedatasource_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(23, "selectdatamember_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(24, "editdatasource_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(25, "managedatasource_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(26, "grid_16x16.png")
        Me.SharedImageCollection1.ImageSource.Images.SetKeyName(27, "textbox_16x16.png")
        Me.SharedImageCollection1.ParentControl = Me
        '
        'lnkStaticBuyUpgrade
        '
        Me.lnkStaticBuyUpgrade.AllowHtmlText = DevExpress.Utils.DefaultBoolean.[True]
        Me.lnkStaticBuyUpgrade.Id = 8
        Me.lnkStaticBuyUpgrade.Name = "lnkStaticBuyUpgrade"
        '
        'imgList
        '
        Me.imgList.ImageStream = CType(resources.GetObject("imgList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgList.TransparentColor = System.Drawing.Color.Transparent
        Me.imgList.Images.SetKeyName(0, "Signs3_1.png")
        Me.imgList.Images.SetKeyName(1, "Signs3_3.png")
        Me.imgList.Images.SetKeyName(2, "TrafficLights4_2.png")
        Me.imgList.Images.SetKeyName(3, "EditDataSource_16x16.png")
        Me.imgList.Images.SetKeyName(4, "Database_16x16.png")
        Me.imgList.Images.SetKeyName(5, "AddNewDataSource_16x16.png")
        Me.imgList.Images.SetKeyName(6, "DeleteDataSource_16x16.png")
        Me.imgList.Images.SetKeyName(7, "TrafficLights3_3.png")
        Me.imgList.Images.SetKeyName(8, "TrafficLights4_1.png")
        Me.imgList.Images.SetKeyName(9, "Open_16x16.png")
        Me.imgList.Images.SetKeyName(10, "Tag_16x16.png")
        '
        'DockManager1
        '
        Me.DockManager1.DockingOptions.ShowCaptionImage = True
        Me.DockManager1.Form = Me
        Me.DockManager1.HiddenPanels.AddRange(New DevExpress.XtraBars.Docking.DockPanel() {Me.pnlOutputWindow, Me.pnlPreview, Me.pnlProperties})
        Me.DockManager1.MenuManager = Me.RibbonControl1
        Me.DockManager1.RootPanels.AddRange(New DevExpress.XtraBars.Docking.DockPanel() {Me.pnlEventsTree})
        Me.DockManager1.TopZIndexControls.AddRange(New String() {"DevExpress.XtraBars.BarDockControl", "DevExpress.XtraBars.StandaloneBarDockControl", "System.Windows.Forms.StatusBar", "DevExpress.XtraBars.Ribbon.RibbonStatusBar", "DevExpress.XtraBars.Ribbon.RibbonControl"})
        '
        'pnlOutputWindow
        '
        Me.pnlOutputWindow.Controls.Add(Me.ControlContainer1)
        Me.pnlOutputWindow.Dock = DevExpress.XtraBars.Docking.DockingStyle.Bottom
        Me.pnlOutputWindow.ID = New System.Guid("9172ad01-b727-40e5-995a-eafd833e1c16")
        Me.pnlOutputWindow.ImageOptions.Image = CType(resources.GetObject("pnlOutputWindow.ImageOptions.Image"), System.Drawing.Image)
        Me.pnlOutputWindow.Location = New System.Drawing.Point(0, 0)
        Me.pnlOutputWindow.Name = "pnlOutputWindow"
        Me.pnlOutputWindow.OriginalSize = New System.Drawing.Size(200, 200)
        Me.pnlOutputWindow.SavedDock = DevExpress.XtraBars.Docking.DockingStyle.Bottom
        Me.pnlOutputWindow.SavedIndex = 1
        Me.pnlOutputWindow.Size = New System.Drawing.Size(1154, 200)
        Me.pnlOutputWindow.Text = "Output"
        Me.pnlOutputWindow.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Hidden
        '
        'ControlContainer1
        '
        Me.ControlContainer1.Controls.Add(Me.m_Output)
        Me.ControlContainer1.Location = New System.Drawing.Point(4, 25)
        Me.ControlContainer1.Name = "ControlContainer1"
        Me.ControlContainer1.Size = New System.Drawing.Size(1146, 171)
        Me.ControlContainer1.TabIndex = 0
        '
        'm_Output
        '
        Me.m_Output.AllowCopyInTrial = False
        Me.m_Output.AskToSaveDocumentOnClose = False
        Me.m_Output.Dock = System.Windows.Forms.DockStyle.Fill
        Me.m_Output.Location = New System.Drawing.Point(0, 0)
        Me.m_Output.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.m_Output.MaskSensitiveInformation = True
        Me.m_Output.Name = "m_Output"
        Me.m_Output.ReadOnly = True
        Me.m_Output.ScrollToCarretOnAppend = True
        Me.m_Output.Size = New System.Drawing.Size(1146, 171)
        Me.m_Output.TabIndex = 0
        '
        'pnlPreview
        '
        Me.pnlPreview.Controls.Add(Me.ControlContainer2)
        Me.pnlPreview.Dock = DevExpress.XtraBars.Docking.DockingStyle.Right
        Me.pnlPreview.ID = New System.Guid("f49af800-9be1-4bff-9770-164ed4cd1136")
        Me.pnlPreview.Location = New System.Drawing.Point(0, 0)
        Me.pnlPreview.Name = "pnlPreview"
        Me.pnlPreview.OriginalSize = New System.Drawing.Size(310, 200)
        Me.pnlPreview.SavedDock = DevExpress.XtraBars.Docking.DockingStyle.Right
        Me.pnlPreview.SavedIndex = 1
        Me.pnlPreview.Size = New System.Drawing.Size(310, 471)
        Me.pnlPreview.Text = "Preview"
        Me.pnlPreview.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Hidden
        '
        'ControlContainer2
        '
        Me.ControlContainer2.Controls.Add(Me.UcPreviewView1)
        Me.ControlContainer2.Location = New System.Drawing.Point(5, 23)
        Me.ControlContainer2.Name = "ControlContainer2"
        Me.ControlContainer2.Size = New System.Drawing.Size(301, 444)
        Me.ControlContainer2.TabIndex = 0
        '
        'UcPreviewView1
        '
        Me.UcPreviewView1.AllowCopyInTrial = False
        Me.UcPreviewView1.AskToSaveDocumentOnClose = False
        Me.UcPreviewView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcPreviewView1.Location = New System.Drawing.Point(0, 0)
        Me.UcPreviewView1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.UcPreviewView1.MaskSensitiveInformation = True
        Me.UcPreviewView1.Name = "UcPreviewView1"
        Me.UcPreviewView1.ReadOnly = True
        Me.UcPreviewView1.ScrollToCarretOnAppend = True
        Me.UcPreviewView1.Size = New System.Drawing.Size(301, 444)
        Me.UcPreviewView1.TabIndex = 0
        '
        'pnlProperties
        '
        Me.pnlProperties.Controls.Add(Me.DockPanel1_Container)
        Me.pnlProperties.Dock = DevExpress.XtraBars.Docking.DockingStyle.Right
        Me.pnlProperties.ID = New System.Guid("92c03594-f0d0-4069-b030-c74e831377e9")
        Me.pnlProperties.Location = New System.Drawing.Point(0, 0)
        Me.pnlProperties.Name = "pnlProperties"
        Me.pnlProperties.Options.AllowDockAsTabbedDocument = False
        Me.pnlProperties.OriginalSize = New System.Drawing.Size(288, 200)
        Me.pnlProperties.SavedDock = DevExpress.XtraBars.Docking.DockingStyle.Right
        Me.pnlProperties.SavedIndex = 0
        Me.pnlProperties.Size = New System.Drawing.Size(288, 471)
        Me.pnlProperties.Text = "Properties"
        Me.pnlProperties.Visibility = DevExpress.XtraBars.Docking.DockVisibility.Hidden
        '
        'DockPanel1_Container
        '
        Me.DockPanel1_Container.Controls.Add(Me.grdProperties)
        Me.DockPanel1_Container.Location = New System.Drawing.Point(5, 23)
        Me.DockPanel1_Container.Name = "DockPanel1_Container"
        Me.DockPanel1_Container.Size = New System.Drawing.Size(279, 444)
        Me.DockPanel1_Container.TabIndex = 0
        '
        'grdProperties
        '
        Me.grdProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdProperties.Location = New System.Drawing.Point(0, 0)
        Me.grdProperties.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.grdProperties.Name = "grdProperties"
        Me.grdProperties.SelectedObject = Nothing
        Me.grdProperties.Size = New System.Drawing.Size(279, 444)
        Me.grdProperties.TabIndex = 0
        '
        'pnlEventsTree
        '
        Me.pnlEventsTree.Controls.Add(Me.ControlContainer3)
        Me.pnlEventsTree.Dock = DevExpress.XtraBars.Docking.DockingStyle.Left
        Me.pnlEventsTree.ID = New System.Guid("8fc10f86-2d6d-4acd-9794-f66445d339c7")
        Me.pnlEventsTree.Location = New System.Drawing.Point(0, 167)
        Me.pnlEventsTree.Name = "pnlEventsTree"
        Me.pnlEventsTree.OriginalSize = New System.Drawing.Size(341, 200)
        Me.pnlEventsTree.Size = New System.Drawing.Size(341, 477)
        Me.pnlEventsTree.Text = "Event Logs"
        '
        'ControlContainer3
        '
        Me.ControlContainer3.Controls.Add(Me.UcComputerEventLogsTreeBrowser1)
        Me.ControlContainer3.Location = New System.Drawing.Point(5, 25)
        Me.ControlContainer3.Name = "ControlContainer3"
        Me.ControlContainer3.Size = New System.Drawing.Size(329, 447)
        Me.ControlContainer3.TabIndex = 0
        '
        'UcComputerEventLogsTreeBrowser1
        '
        Me.UcComputerEventLogsTreeBrowser1.Computers = CType(resources.GetObject("UcComputerEventLogsTreeBrowser1.Computers"), System.Collections.Generic.List(Of String))
        Me.UcComputerEventLogsTreeBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcComputerEventLogsTreeBrowser1.FileSearchPattern = "*.*"
        Me.UcComputerEventLogsTreeBrowser1.HideExtension = True
        Me.UcComputerEventLogsTreeBrowser1.Images = Nothing
        Me.UcComputerEventLogsTreeBrowser1.LoadAllItemsRecursive = False
        Me.UcComputerEventLogsTreeBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.UcComputerEventLogsTreeBrowser1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.UcComputerEventLogsTreeBrowser1.Name = "UcComputerEventLogsTreeBrowser1"
        Me.UcComputerEventLogsTreeBrowser1.Size = New System.Drawing.Size(329, 447)
        Me.UcComputerEventLogsTreeBrowser1.TabIndex = 0
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.ItemLinks.Add(Me.btnBuyNow)
        Me.RibbonPageGroup1.ItemLinks.Add(BarButtonItem40)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "Registration"
        '
        'RibbonPageGroup5
        '
        Me.RibbonPageGroup5.ItemLinks.Add(Me.btnBuyNow)
        Me.RibbonPageGroup5.ItemLinks.Add(BarButtonItem40)
        Me.RibbonPageGroup5.Name = "RibbonPageGroup5"
        Me.RibbonPageGroup5.Text = "Registration"
        '
        'RibbonPageGroup6
        '
        Me.RibbonPageGroup6.ItemLinks.Add(Me.btnBuyNow)
        Me.RibbonPageGroup6.ItemLinks.Add(BarButtonItem40)
        Me.RibbonPageGroup6.Name = "RibbonPageGroup6"
        Me.RibbonPageGroup6.Text = "Registration"
        '
        'DocumentManager1
        '
        Me.DocumentManager1.MdiParent = Me
        Me.DocumentManager1.MenuManager = Me.RibbonControl1
        Me.DocumentManager1.View = Me.TabbedView1
        Me.DocumentManager1.ViewCollection.AddRange(New DevExpress.XtraBars.Docking2010.Views.BaseView() {Me.TabbedView1})
        '
        'DefaultBarAndDockingController1
        '
        Me.DefaultBarAndDockingController1.Controller.PropertiesBar.ScaleIcons = False
        Me.DefaultBarAndDockingController1.Controller.PropertiesRibbon.ScaleIcons = False
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 16)
        Me.ClientSize = New System.Drawing.Size(1154, 644)
        Me.Controls.Add(Me.pnlEventsTree)
        Me.Controls.Add(Me.RibbonControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.Name = "frmMain"
        Me.Ribbon = Me.RibbonControl1
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ApplicationMenu1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SharedImageCollection1.ImageSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SharedImageCollection1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DockManager1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlOutputWindow.ResumeLayout(False)
        Me.ControlContainer1.ResumeLayout(False)
        Me.pnlPreview.ResumeLayout(False)
        Me.ControlContainer2.ResumeLayout(False)
        Me.pnlProperties.ResumeLayout(False)
        Me.DockPanel1_Container.ResumeLayout(False)
        Me.pnlEventsTree.ResumeLayout(False)
        Me.ControlContainer3.ResumeLayout(False)
        CType(Me.DocumentManager1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TabbedView1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DefaultBarAndDockingController1.Controller, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents DockManager1 As DockManager
    Friend WithEvents pnlProperties As DevExpress.XtraBars.Docking.DockPanel
    Friend WithEvents DockPanel1_Container As DevExpress.XtraBars.Docking.ControlContainer
    Friend WithEvents ApplicationMenu1 As DevExpress.XtraBars.Ribbon.ApplicationMenu
    Friend WithEvents pnlOutputWindow As DevExpress.XtraBars.Docking.DockPanel
    Friend WithEvents ControlContainer1 As DevExpress.XtraBars.Docking.ControlContainer
    Private WithEvents m_Output As AlreLor.WinForms.ucOutputWindow
    Friend WithEvents grpRegistration As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Private WithEvents btnTest As BarButtonItem
    Friend WithEvents BarButtonItem28 As BarButtonItem
    Friend WithEvents BarButtonItem29 As BarButtonItem
    Friend WithEvents btnNew As BarButtonItem
    Friend WithEvents RibbonControl1 As RibbonControl
    Friend WithEvents galMenuSkins As RibbonGalleryBarItem
    Friend WithEvents btnShowHideOutputWindow As BarButtonItem
    Friend WithEvents btnBuyNow As BarButtonItem
    Friend WithEvents grpHelp As RibbonPageGroup
    Friend WithEvents SharedImageCollection1 As SharedImageCollection
    Friend WithEvents BarButtonItem5 As BarButtonItem
    Friend WithEvents BarButtonItem7 As BarButtonItem
    Friend WithEvents RibbonPageGroup1 As RibbonPageGroup
    Friend WithEvents RibbonPageGroup5 As RibbonPageGroup
    Friend WithEvents RibbonPageGroup6 As RibbonPageGroup
    Friend WithEvents BarButtonItem8 As BarButtonItem
    Friend WithEvents DocumentManager1 As DevExpress.XtraBars.Docking2010.DocumentManager
    Friend WithEvents TabbedView1 As TabbedView
    Friend WithEvents DefaultBarAndDockingController1 As DefaultBarAndDockingController
    Friend WithEvents lnkStaticBuyUpgrade As BarStaticItem
    Friend WithEvents pnlPreview As DevExpress.XtraBars.Docking.DockPanel
    Friend WithEvents ControlContainer2 As DevExpress.XtraBars.Docking.ControlContainer
    Friend WithEvents UcPreviewView1 As AlreLor.WinForms.ucPreviewView
    Friend WithEvents grdProperties As AlreLor.WinForms.ucPropertyGrid
    Friend WithEvents pnlEventsTree As DevExpress.XtraBars.Docking.DockPanel
    Friend WithEvents ControlContainer3 As DevExpress.XtraBars.Docking.ControlContainer
    Friend WithEvents UcComputerEventLogsTreeBrowser1 As FilesTreeBrowser.ucComputerEventLogsTreeBrowser
    Friend WithEvents BarButtonItem9 As BarButtonItem
    Friend WithEvents grpActions As RibbonPageGroup
    Friend WithEvents BarButtonItem16 As BarButtonItem
    Friend WithEvents galPalleteSkins As RibbonGalleryBarItem
    Friend WithEvents grpOnTheWeb As RibbonPageGroup
    Friend WithEvents grpTools As RibbonPageGroup
    Friend WithEvents imgList As System.Windows.Forms.ImageList
End Class
