Namespace SyntaxEditor
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucLplTextEditor
    Inherits DevExpress.XtraEditors.XtraUserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucLplTextEditor))
        Dim Document1 As ActiproSoftware.SyntaxEditor.Document = New ActiproSoftware.SyntaxEditor.Document()
        Dim EditorViewButtonCommand1 As ActiproSoftware.SyntaxEditor.EditorViewButtonCommand = New ActiproSoftware.SyntaxEditor.EditorViewButtonCommand()
        Dim EditorViewButtonCommand2 As ActiproSoftware.SyntaxEditor.EditorViewButtonCommand = New ActiproSoftware.SyntaxEditor.EditorViewButtonCommand()
        Dim EditorViewButtonCommand3 As ActiproSoftware.SyntaxEditor.EditorViewButtonCommand = New ActiproSoftware.SyntaxEditor.EditorViewButtonCommand()
        Dim EditorViewButtonCommand4 As ActiproSoftware.SyntaxEditor.EditorViewButtonCommand = New ActiproSoftware.SyntaxEditor.EditorViewButtonCommand()
        Me.imageList = New System.Windows.Forms.ImageList(Me.components)
        Me.editor = New AlreLor.LplTextEditor.SyntaxEditorExtended()
        Me.BarManager1 = New DevExpress.XtraBars.BarManager(Me.components)
        Me.menuBar = New DevExpress.XtraBars.Bar()
        Me.lblStatusText = New DevExpress.XtraBars.BarStaticItem()
        Me.toolBar = New DevExpress.XtraBars.Bar()
        Me.barDockControlTop = New DevExpress.XtraBars.BarDockControl()
        Me.barDockControlBottom = New DevExpress.XtraBars.BarDockControl()
        Me.barDockControlLeft = New DevExpress.XtraBars.BarDockControl()
        Me.barDockControlRight = New DevExpress.XtraBars.BarDockControl()
        Me.RepositoryItemSpinEdit1 = New DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit()
        Me.Bar1 = New DevExpress.XtraBars.Bar()
        Me.Bar2 = New DevExpress.XtraBars.Bar()
        CType(Me.BarManager1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemSpinEdit1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'imageList
        '
        Me.imageList.ImageStream = CType(resources.GetObject("imageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imageList.TransparentColor = System.Drawing.Color.Transparent
        Me.imageList.Images.SetKeyName(0, "")
        Me.imageList.Images.SetKeyName(1, "")
        Me.imageList.Images.SetKeyName(2, "")
        Me.imageList.Images.SetKeyName(3, "")
        Me.imageList.Images.SetKeyName(4, "")
        Me.imageList.Images.SetKeyName(5, "")
        Me.imageList.Images.SetKeyName(6, "")
        Me.imageList.Images.SetKeyName(7, "")
        Me.imageList.Images.SetKeyName(8, "")
        Me.imageList.Images.SetKeyName(9, "")
        Me.imageList.Images.SetKeyName(10, "")
        Me.imageList.Images.SetKeyName(11, "")
        Me.imageList.Images.SetKeyName(12, "")
        Me.imageList.Images.SetKeyName(13, "")
        Me.imageList.Images.SetKeyName(14, "")
        Me.imageList.Images.SetKeyName(15, "")
        Me.imageList.Images.SetKeyName(16, "")
        Me.imageList.Images.SetKeyName(17, "")
        Me.imageList.Images.SetKeyName(18, "")
        Me.imageList.Images.SetKeyName(19, "")
        Me.imageList.Images.SetKeyName(20, "")
        Me.imageList.Images.SetKeyName(21, "")
        Me.imageList.Images.SetKeyName(22, "")
        Me.imageList.Images.SetKeyName(23, "")
        Me.imageList.Images.SetKeyName(24, "")
        Me.imageList.Images.SetKeyName(25, "")
        Me.imageList.Images.SetKeyName(26, "")
        Me.imageList.Images.SetKeyName(27, "")
        Me.imageList.Images.SetKeyName(28, "")
        Me.imageList.Images.SetKeyName(29, "")
        Me.imageList.Images.SetKeyName(30, "")
        Me.imageList.Images.SetKeyName(31, "Next_16x16.png")
        Me.imageList.Images.SetKeyName(32, "Properties_16x16.png")
        '
        'editor
        '
        Me.editor.AllowDrop = True
        Me.editor.BracketHighlightingVisible = True
        Me.editor.DefaultContextMenuEnabled = False
        Me.editor.Dock = System.Windows.Forms.DockStyle.Fill
        Document1.LineModificationMarkingEnabled = True
        Document1.Outlining.Mode = ActiproSoftware.SyntaxEditor.OutliningMode.Automatic
        Me.editor.Document = Document1
        Me.editor.Font = New System.Drawing.Font("Consolas", 10.0!)
        Me.editor.IntelliPrompt.DropShadowEnabled = True
        Me.editor.IntelliPrompt.SmartTag.ClearOnDocumentModification = True
        Me.editor.IntelliPrompt.SmartTag.MultipleSmartTagsEnabled = False
        Me.editor.LineNumberMarginFont = New System.Drawing.Font("Consolas", 10.0!)
        Me.editor.LineNumberMarginVisible = True
        Me.editor.LineNumberMarginWidth = 30
        Me.editor.Location = New System.Drawing.Point(0, 63)
        Me.editor.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.editor.Name = "editor"
        EditorViewButtonCommand1.Image = CType(resources.GetObject("EditorViewButtonCommand1.Image"), System.Drawing.Image)
        EditorViewButtonCommand1.Name = "PageUp"
        EditorViewButtonCommand1.ToolTipText = "Page Up"
        EditorViewButtonCommand2.Image = CType(resources.GetObject("EditorViewButtonCommand2.Image"), System.Drawing.Image)
        EditorViewButtonCommand2.Name = "PageDown"
        EditorViewButtonCommand2.ToolTipText = "Page Down"
        EditorViewButtonCommand3.Image = CType(resources.GetObject("EditorViewButtonCommand3.Image"), System.Drawing.Image)
        EditorViewButtonCommand3.Name = "Bottom"
        EditorViewButtonCommand3.ToolTipText = "Go to bottom of the text"
        Me.editor.ScrollBarBottomButtons.Add(EditorViewButtonCommand1)
        Me.editor.ScrollBarBottomButtons.Add(EditorViewButtonCommand2)
        Me.editor.ScrollBarBottomButtons.Add(EditorViewButtonCommand3)
        EditorViewButtonCommand4.Image = CType(resources.GetObject("EditorViewButtonCommand4.Image"), System.Drawing.Image)
        EditorViewButtonCommand4.Name = "Top"
        EditorViewButtonCommand4.ToolTipText = "Go to the top of the text"
        Me.editor.ScrollBarTopButtons.Add(EditorViewButtonCommand4)
        Me.editor.Size = New System.Drawing.Size(981, 448)
        Me.editor.TabIndex = 10
        Me.editor.VerticalScrollBarHintEnabled = True
        '
        'BarManager1
        '
        Me.BarManager1.AllowCustomization = False
        Me.BarManager1.AllowMoveBarOnToolbar = False
        Me.BarManager1.AllowQuickCustomization = False
        Me.BarManager1.AllowShowToolbarsPopup = False
        Me.BarManager1.Bars.AddRange(New DevExpress.XtraBars.Bar() {Me.menuBar, Me.toolBar})
        Me.BarManager1.DockControls.Add(Me.barDockControlTop)
        Me.BarManager1.DockControls.Add(Me.barDockControlBottom)
        Me.BarManager1.DockControls.Add(Me.barDockControlLeft)
        Me.BarManager1.DockControls.Add(Me.barDockControlRight)
        Me.BarManager1.Form = Me
        Me.BarManager1.Images = Me.imageList
        Me.BarManager1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.lblStatusText})
        Me.BarManager1.MaxItemId = 110
        Me.BarManager1.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.RepositoryItemSpinEdit1})
        '
        'menuBar
        '
        Me.menuBar.BarName = "menuBar"
        Me.menuBar.DockCol = 0
        Me.menuBar.DockRow = 0
        Me.menuBar.DockStyle = DevExpress.XtraBars.BarDockStyle.Top
        Me.menuBar.FloatLocation = New System.Drawing.Point(38, 135)
        Me.menuBar.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.lblStatusText)})
        Me.menuBar.OptionsBar.AllowQuickCustomization = False
        Me.menuBar.OptionsBar.DisableClose = True
        Me.menuBar.OptionsBar.DisableCustomization = True
        Me.menuBar.OptionsBar.DrawDragBorder = False
        Me.menuBar.OptionsBar.DrawSizeGrip = True
        Me.menuBar.OptionsBar.UseWholeRow = True
        Me.menuBar.Text = "menuBar"
        '
        'lblStatusText
        '
        Me.lblStatusText.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Right
        Me.lblStatusText.AutoSize = DevExpress.XtraBars.BarStaticItemSize.Spring
        Me.lblStatusText.Caption = "Ch: Col: Ln: Sel:"
        Me.lblStatusText.Id = 108
        Me.lblStatusText.Name = "lblStatusText"
        Me.lblStatusText.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'toolBar
        '
        Me.toolBar.BarName = "toolBar"
        Me.toolBar.DockCol = 0
        Me.toolBar.DockRow = 1
        Me.toolBar.DockStyle = DevExpress.XtraBars.BarDockStyle.Top
        Me.toolBar.FloatLocation = New System.Drawing.Point(47, 131)
        Me.toolBar.OptionsBar.AllowRename = True
        Me.toolBar.OptionsBar.UseWholeRow = True
        Me.toolBar.Text = "toolBar"
        '
        'barDockControlTop
        '
        Me.barDockControlTop.CausesValidation = False
        Me.barDockControlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.barDockControlTop.Location = New System.Drawing.Point(0, 0)
        Me.barDockControlTop.Manager = Me.BarManager1
        Me.barDockControlTop.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.barDockControlTop.Size = New System.Drawing.Size(981, 63)
        '
        'barDockControlBottom
        '
        Me.barDockControlBottom.CausesValidation = False
        Me.barDockControlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.barDockControlBottom.Location = New System.Drawing.Point(0, 511)
        Me.barDockControlBottom.Manager = Me.BarManager1
        Me.barDockControlBottom.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.barDockControlBottom.Size = New System.Drawing.Size(981, 0)
        '
        'barDockControlLeft
        '
        Me.barDockControlLeft.CausesValidation = False
        Me.barDockControlLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.barDockControlLeft.Location = New System.Drawing.Point(0, 63)
        Me.barDockControlLeft.Manager = Me.BarManager1
        Me.barDockControlLeft.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.barDockControlLeft.Size = New System.Drawing.Size(0, 448)
        '
        'barDockControlRight
        '
        Me.barDockControlRight.CausesValidation = False
        Me.barDockControlRight.Dock = System.Windows.Forms.DockStyle.Right
        Me.barDockControlRight.Location = New System.Drawing.Point(981, 63)
        Me.barDockControlRight.Manager = Me.BarManager1
        Me.barDockControlRight.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.barDockControlRight.Size = New System.Drawing.Size(0, 448)
        '
        'RepositoryItemSpinEdit1
        '
        Me.RepositoryItemSpinEdit1.AutoHeight = False
        Me.RepositoryItemSpinEdit1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton()})
        Me.RepositoryItemSpinEdit1.IsFloatValue = False
        Me.RepositoryItemSpinEdit1.Mask.EditMask = "N00"
        Me.RepositoryItemSpinEdit1.MaxValue = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.RepositoryItemSpinEdit1.MinValue = New Decimal(New Integer() {1, 0, 0, 0})
        Me.RepositoryItemSpinEdit1.Name = "RepositoryItemSpinEdit1"
        '
        'Bar1
        '
        Me.Bar1.BarName = "Custom 3"
        Me.Bar1.DockCol = 0
        Me.Bar1.DockRow = 1
        Me.Bar1.DockStyle = DevExpress.XtraBars.BarDockStyle.Top
        Me.Bar1.Text = "Custom 3"
        '
        'Bar2
        '
        Me.Bar2.BarName = "Custom 3"
        Me.Bar2.DockCol = 0
        Me.Bar2.DockRow = 1
        Me.Bar2.DockStyle = DevExpress.XtraBars.BarDockStyle.Top
        Me.Bar2.Text = "Custom 3"
        '
        'ucLplTextEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.editor)
        Me.Controls.Add(Me.barDockControlLeft)
        Me.Controls.Add(Me.barDockControlRight)
        Me.Controls.Add(Me.barDockControlBottom)
        Me.Controls.Add(Me.barDockControlTop)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "ucLplTextEditor"
        Me.Size = New System.Drawing.Size(981, 511)
        CType(Me.BarManager1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemSpinEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents imageList As ImageList

    Public WithEvents editor As SyntaxEditorExtended
    Friend WithEvents BarManager1 As DevExpress.XtraBars.BarManager
    Friend WithEvents RepositoryItemSpinEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
    Friend WithEvents toolBar As DevExpress.XtraBars.Bar
    Friend WithEvents menuBar As DevExpress.XtraBars.Bar
    Friend WithEvents barDockControlTop As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlBottom As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlLeft As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlRight As DevExpress.XtraBars.BarDockControl
    Friend WithEvents lblStatusText As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents Bar1 As DevExpress.XtraBars.Bar
    Friend WithEvents Bar2 As DevExpress.XtraBars.Bar
End Class
End Namespace
