<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDashboardView
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim BarButtonItem12 As DevExpress.XtraBars.BarButtonItem
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmDashboardView))
        Dim SuperToolTip5 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipItem11 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim RibbonPageGroup3 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
        Me.BarButtonItem2 = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.ApplicationMenu1 = New DevExpress.XtraBars.Ribbon.ApplicationMenu(Me.components)
        Me.BarButtonItem1 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem10 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem7 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem3 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem4 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem5 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem6 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem8 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem9 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem11 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnShare = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPageGroup2 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.ucDashboardViewerEx = New AlreLor.EventLogObserver.DashboardViewerEx(Me.components)
        BarButtonItem12 = New DevExpress.XtraBars.BarButtonItem()
        RibbonPageGroup3 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        CType(Me.RibbonControl1, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ApplicationMenu1, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ucDashboardViewerEx, ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BarButtonItem12
        '
        BarButtonItem12.Caption = "Extract Data Files"
        BarButtonItem12.Id = 16
        BarButtonItem12.ImageOptions.Image = CType(resources.GetObject("BarButtonItem12.ImageOptions.Image"), Image)
        BarButtonItem12.Name = "BarButtonItem12"
        BarButtonItem12.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        ToolTipItem11.Text = "Extract data fiels (documets or data extracts) if they were packed with the proje" &
    "ct"
        SuperToolTip5.Items.Add(ToolTipItem11)
        BarButtonItem12.SuperTip = SuperToolTip5
        BarButtonItem12.Tag = "Extract Data Files"
        BarButtonItem12.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        '
        'RibbonPageGroup3
        '
        RibbonPageGroup3.ItemLinks.Add(Me.BarButtonItem2)
        RibbonPageGroup3.Name = "RibbonPageGroup3"
        RibbonPageGroup3.Text = "Change"
        '
        'BarButtonItem2
        '
        Me.BarButtonItem2.Caption = "Edit in Designer"
        Me.BarButtonItem2.Id = 2
        Me.BarButtonItem2.ImageOptions.Image = My.Resources.Resources.design_16x161
        Me.BarButtonItem2.ImageOptions.LargeImage = My.Resources.Resources.design_32x321
        Me.BarButtonItem2.Name = "BarButtonItem2"
        Me.BarButtonItem2.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        Me.BarButtonItem2.Tag = "Run Designer"
        '
        'RibbonControl1
        '
        Me.RibbonControl1.ApplicationButtonDropDownControl = Me.ApplicationMenu1
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.RibbonControl1.SearchEditItem, Me.BarButtonItem1, Me.BarButtonItem2, Me.BarButtonItem3, Me.BarButtonItem4, Me.BarButtonItem5, Me.BarButtonItem6, Me.BarButtonItem7, Me.BarButtonItem8, Me.BarButtonItem9, Me.BarButtonItem10, Me.BarButtonItem11, Me.btnShare, BarButtonItem12})
        Me.RibbonControl1.Location = New Point(0, 0)
        Me.RibbonControl1.MaxItemId = 17
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1})
        Me.RibbonControl1.QuickToolbarItemLinks.Add(Me.BarButtonItem1)
        Me.RibbonControl1.QuickToolbarItemLinks.Add(Me.BarButtonItem11, True)
        Me.RibbonControl1.QuickToolbarItemLinks.Add(Me.BarButtonItem9, True)
        Me.RibbonControl1.QuickToolbarItemLinks.Add(Me.BarButtonItem4)
        Me.RibbonControl1.QuickToolbarItemLinks.Add(Me.BarButtonItem10)
        Me.RibbonControl1.QuickToolbarItemLinks.Add(Me.btnShare, True)
        Me.RibbonControl1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.Office2013
        Me.RibbonControl1.Size = New Size(1046, 146)
        '
        'ApplicationMenu1
        '
        Me.ApplicationMenu1.ItemLinks.Add(Me.BarButtonItem1)
        Me.ApplicationMenu1.ItemLinks.Add(Me.BarButtonItem10)
        Me.ApplicationMenu1.ItemLinks.Add(Me.BarButtonItem7, True)
        Me.ApplicationMenu1.Name = "ApplicationMenu1"
        Me.ApplicationMenu1.Ribbon = Me.RibbonControl1
        '
        'BarButtonItem1
        '
        Me.BarButtonItem1.Caption = "Reload Data"
        Me.BarButtonItem1.Id = 1
        Me.BarButtonItem1.ImageOptions.Image = My.Resources.Resources.refresh2_16x16
        Me.BarButtonItem1.ImageOptions.LargeImage = My.Resources.Resources.refresh2_32x32
        Me.BarButtonItem1.Name = "BarButtonItem1"
        Me.BarButtonItem1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        Me.BarButtonItem1.Tag = "Refresh"
        '
        'BarButtonItem10
        '
        Me.BarButtonItem10.Caption = "Print Preview"
        Me.BarButtonItem10.Id = 10
        Me.BarButtonItem10.ImageOptions.Image = My.Resources.Resources.preview_16x16
        Me.BarButtonItem10.ImageOptions.LargeImage = My.Resources.Resources.preview_32x32
        Me.BarButtonItem10.Name = "BarButtonItem10"
        Me.BarButtonItem10.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Me.BarButtonItem10.Tag = "Print"
        '
        'BarButtonItem7
        '
        Me.BarButtonItem7.Id = 15
        Me.BarButtonItem7.Name = "BarButtonItem7"
        '
        'BarButtonItem3
        '
        Me.BarButtonItem3.Caption = "Open Layout"
        Me.BarButtonItem3.Id = 3
        Me.BarButtonItem3.ImageOptions.Image = CType(resources.GetObject("BarButtonItem3.ImageOptions.Image"), Image)
        Me.BarButtonItem3.Name = "BarButtonItem3"
        Me.BarButtonItem3.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Me.BarButtonItem3.Tag = "Load Dashboard Layout"
        '
        'BarButtonItem4
        '
        Me.BarButtonItem4.Caption = "Save Dashboard Image to File"
        Me.BarButtonItem4.Id = 4
        Me.BarButtonItem4.ImageOptions.Image = My.Resources.Resources.image_16x16
        Me.BarButtonItem4.ImageOptions.LargeImage = My.Resources.Resources.image_32x32
        Me.BarButtonItem4.Name = "BarButtonItem4"
        Me.BarButtonItem4.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Me.BarButtonItem4.Tag = "Save Dashboard Image to File"
        '
        'BarButtonItem5
        '
        Me.BarButtonItem5.Caption = "Export to document"
        Me.BarButtonItem5.Id = 5
        Me.BarButtonItem5.ImageOptions.Image = My.Resources.Resources.exporttopdf_16x16
        Me.BarButtonItem5.ImageOptions.LargeImage = My.Resources.Resources.exporttopdf_32x32
        Me.BarButtonItem5.Name = "BarButtonItem5"
        Me.BarButtonItem5.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Me.BarButtonItem5.Tag = "Save Dashboard Document"
        '
        'BarButtonItem6
        '
        Me.BarButtonItem6.Caption = "New Dashboard"
        Me.BarButtonItem6.Id = 6
        Me.BarButtonItem6.ImageOptions.Image = CType(resources.GetObject("BarButtonItem6.ImageOptions.Image"), Image)
        Me.BarButtonItem6.Name = "BarButtonItem6"
        Me.BarButtonItem6.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Me.BarButtonItem6.Tag = "New Dashboard"
        '
        'BarButtonItem8
        '
        Me.BarButtonItem8.Caption = "Save Layout to File"
        Me.BarButtonItem8.Id = 8
        Me.BarButtonItem8.ImageOptions.Image = CType(resources.GetObject("BarButtonItem8.ImageOptions.Image"), Image)
        Me.BarButtonItem8.Name = "BarButtonItem8"
        Me.BarButtonItem8.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Me.BarButtonItem8.Tag = "Save Dashboard Layout"
        '
        'BarButtonItem9
        '
        Me.BarButtonItem9.Caption = "Copy Dashboard Image To Clipboard"
        Me.BarButtonItem9.Id = 9
        Me.BarButtonItem9.ImageOptions.Image = My.Resources.Resources.copy_16x16
        Me.BarButtonItem9.ImageOptions.LargeImage = My.Resources.Resources.copy_32x32
        Me.BarButtonItem9.Name = "BarButtonItem9"
        Me.BarButtonItem9.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Me.BarButtonItem9.Tag = "Copy Dashboard Image To Clipboard"
        '
        'BarButtonItem11
        '
        Me.BarButtonItem11.Caption = "Full Screen"
        Me.BarButtonItem11.Id = 13
        Me.BarButtonItem11.ImageOptions.Image = My.Resources.Resources.fittopage_16x16
        Me.BarButtonItem11.ImageOptions.LargeImage = CType(resources.GetObject("BarButtonItem11.ImageOptions.LargeImage"), Image)
        Me.BarButtonItem11.Name = "BarButtonItem11"
        Me.BarButtonItem11.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        '
        'btnShare
        '
        Me.btnShare.Caption = "Share Dashboard"
        Me.btnShare.Id = 14
        Me.btnShare.ImageOptions.Image = My.Resources.Resources.publish_16x16
        Me.btnShare.ImageOptions.LargeImage = My.Resources.Resources.publish_32x32
        Me.btnShare.Name = "btnShare"
        Me.btnShare.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.All
        Me.btnShare.Tag = "Share"
        '
        'RibbonPage1
        '
        Me.RibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroup1, RibbonPageGroup3, Me.RibbonPageGroup2})
        Me.RibbonPage1.ImageOptions.Image = My.Resources.Resources.previewchart_16x16
        Me.RibbonPage1.MergeOrder = 10
        Me.RibbonPage1.Name = "RibbonPage1"
        Me.RibbonPage1.Text = "Dashboard Viewer"
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.ItemLinks.Add(Me.BarButtonItem1)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "Dashboard"
        '
        'RibbonPageGroup2
        '
        Me.RibbonPageGroup2.ItemLinks.Add(Me.btnShare)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarButtonItem9, True)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarButtonItem4, True)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarButtonItem5)
        Me.RibbonPageGroup2.ItemLinks.Add(BarButtonItem12)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarButtonItem10, True)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarButtonItem11, True)
        Me.RibbonPageGroup2.Name = "RibbonPageGroup2"
        Me.RibbonPageGroup2.Text = "View, export and print"
        '
        'ucDashboardViewerEx
        '
        Me.ucDashboardViewerEx.AllowPrintDashboardItems = True
        Me.ucDashboardViewerEx.Dock = DockStyle.Fill
        Me.ucDashboardViewerEx.Location = New Point(0, 146)
        Me.ucDashboardViewerEx.Name = "ucDashboardViewerEx"
        Me.ucDashboardViewerEx.OpenedFile = Nothing
        Me.ucDashboardViewerEx.Size = New Size(1046, 279)
        Me.ucDashboardViewerEx.TabIndex = 2
        '
        'frmDashboardView
        '
        Me.AllowFormGlass = DevExpress.Utils.DefaultBoolean.[True]
        Me.AutoScaleDimensions = New Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(1046, 425)
        Me.Controls.Add(Me.ucDashboardViewerEx)
        Me.Controls.Add(Me.RibbonControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), Drawing.Icon)
        Me.Name = "frmDashboardView"
        Me.Ribbon = Me.RibbonControl1
        Me.Text = "Dashboard Viewer"
        Me.WindowState = FormWindowState.Maximized
        CType(Me.RibbonControl1, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ApplicationMenu1, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ucDashboardViewerEx, ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents BarButtonItem1 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents BarButtonItem2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem3 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ucDashboardViewerEx As DashboardViewerEx
    Friend WithEvents BarButtonItem4 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem5 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem6 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem7 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem8 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem9 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem10 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroup2 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents ApplicationMenu1 As DevExpress.XtraBars.Ribbon.ApplicationMenu
    Friend WithEvents BarButtonItem11 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents btnShare As DevExpress.XtraBars.BarButtonItem
End Class
