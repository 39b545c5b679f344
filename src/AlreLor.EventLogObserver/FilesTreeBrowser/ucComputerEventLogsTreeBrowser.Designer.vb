Namespace FilesTreeBrowser
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucComputerEventLogsTreeBrowser
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Dim EditorButtonImageOptions1 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject1 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject2 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject3 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject4 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim EditorButtonImageOptions2 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject5 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject6 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject7 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject8 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Me.SearchControl1 = New DevExpress.XtraEditors.SearchControl()
        Me.TreeList1 = New DevExpress.XtraTreeList.TreeList()
        Me.colName = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.repDisabledTextEdit = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.colLastWriteTime = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.colLastAccessTime = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.colCreationTime = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.colRecordCount = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.colOldestRecordNumber = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.colFileSizeKB = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.colIsLogFull = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.colComputerName = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.colType = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        Me.SvgImageCollection1 = New DevExpress.Utils.SvgImageCollection(Me.components)
        Me.repEditorFile = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.repEditorFolder = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.colStatusDescription = New DevExpress.XtraTreeList.Columns.TreeListColumn()
        CType(Me.SearchControl1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TreeList1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.repDisabledTextEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SvgImageCollection1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.repEditorFile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.repEditorFolder, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SearchControl1
        '
        Me.SearchControl1.Client = Me.TreeList1
        Me.SearchControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.SearchControl1.Location = New System.Drawing.Point(0, 22)
        Me.SearchControl1.Name = "SearchControl1"
        Me.SearchControl1.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Repository.ClearButton(), New DevExpress.XtraEditors.Repository.SearchButton(), New DevExpress.XtraEditors.Repository.MRUButton()})
        Me.SearchControl1.Properties.Client = Me.TreeList1
        Me.SearchControl1.Properties.ShowMRUButton = True
        Me.SearchControl1.Size = New System.Drawing.Size(279, 20)
        Me.SearchControl1.TabIndex = 4
        '
        'TreeList1
        '
        Me.TreeList1.Columns.AddRange(New DevExpress.XtraTreeList.Columns.TreeListColumn() {Me.colName, Me.colLastWriteTime, Me.colLastAccessTime, Me.colCreationTime, Me.colRecordCount, Me.colOldestRecordNumber, Me.colFileSizeKB, Me.colIsLogFull, Me.colComputerName, Me.colStatusDescription, Me.colType})
        Me.TreeList1.ColumnsImageList = Me.SvgImageCollection1
        Me.TreeList1.Cursor = System.Windows.Forms.Cursors.Default
        Me.TreeList1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeList1.FixedLineWidth = 1
        Me.TreeList1.Location = New System.Drawing.Point(0, 42)
        Me.TreeList1.Name = "TreeList1"
        Me.TreeList1.OptionsBehavior.ReadOnly = True
        Me.TreeList1.OptionsDragAndDrop.DragNodesMode = DevExpress.XtraTreeList.DragNodesMode.Multiple
        Me.TreeList1.OptionsFind.ExpandNodesOnIncrementalSearch = True
        Me.TreeList1.OptionsView.AutoWidth = False
        Me.TreeList1.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.repEditorFile, Me.repEditorFolder, Me.repDisabledTextEdit})
        Me.TreeList1.SelectImageList = Me.SvgImageCollection1
        Me.TreeList1.Size = New System.Drawing.Size(279, 434)
        Me.TreeList1.StateImageList = Me.SvgImageCollection1
        Me.TreeList1.TabIndex = 0
        '
        'colName
        '
        Me.colName.Caption = "Log Name"
        Me.colName.ColumnEdit = Me.repDisabledTextEdit
        Me.colName.FieldName = "Log Name"
        Me.colName.MinWidth = 70
        Me.colName.Name = "colName"
        Me.colName.OptionsColumn.AllowEdit = False
        Me.colName.OptionsColumn.AllowFocus = False
        Me.colName.OptionsFilter.AllowAutoFilter = False
        Me.colName.OptionsFilter.AllowFilter = False
        Me.colName.Visible = True
        Me.colName.VisibleIndex = 0
        Me.colName.Width = 244
        '
        'repDisabledTextEdit
        '
        Me.repDisabledTextEdit.Name = "repDisabledTextEdit"
        Me.repDisabledTextEdit.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
        '
        'colLastWriteTime
        '
        Me.colLastWriteTime.Caption = "Last Write Time"
        Me.colLastWriteTime.ColumnEdit = Me.repDisabledTextEdit
        Me.colLastWriteTime.FieldName = "LastWriteTime"
        Me.colLastWriteTime.MinWidth = 80
        Me.colLastWriteTime.Name = "colLastWriteTime"
        Me.colLastWriteTime.OptionsColumn.AllowEdit = False
        Me.colLastWriteTime.OptionsColumn.AllowSort = False
        Me.colLastWriteTime.OptionsFilter.AllowAutoFilter = False
        Me.colLastWriteTime.OptionsFilter.AllowFilter = False
        Me.colLastWriteTime.Visible = True
        Me.colLastWriteTime.VisibleIndex = 2
        Me.colLastWriteTime.Width = 80
        '
        'colLastAccessTime
        '
        Me.colLastAccessTime.Caption = "Last Access Time"
        Me.colLastAccessTime.ColumnEdit = Me.repDisabledTextEdit
        Me.colLastAccessTime.FieldName = "LastAccessTime"
        Me.colLastAccessTime.MinWidth = 80
        Me.colLastAccessTime.Name = "colLastAccessTime"
        Me.colLastAccessTime.OptionsColumn.AllowEdit = False
        Me.colLastAccessTime.OptionsColumn.AllowSort = False
        Me.colLastAccessTime.OptionsFilter.AllowAutoFilter = False
        Me.colLastAccessTime.OptionsFilter.AllowFilter = False
        Me.colLastAccessTime.Visible = True
        Me.colLastAccessTime.VisibleIndex = 3
        Me.colLastAccessTime.Width = 80
        '
        'colCreationTime
        '
        Me.colCreationTime.Caption = "Creation Time"
        Me.colCreationTime.ColumnEdit = Me.repDisabledTextEdit
        Me.colCreationTime.FieldName = "Creation Time"
        Me.colCreationTime.MinWidth = 80
        Me.colCreationTime.Name = "colCreationTime"
        Me.colCreationTime.OptionsColumn.AllowEdit = False
        Me.colCreationTime.OptionsColumn.AllowSort = False
        Me.colCreationTime.OptionsFilter.AllowAutoFilter = False
        Me.colCreationTime.OptionsFilter.AllowFilter = False
        Me.colCreationTime.Visible = True
        Me.colCreationTime.VisibleIndex = 4
        Me.colCreationTime.Width = 80
        '
        'colRecordCount
        '
        Me.colRecordCount.Caption = "Record Count"
        Me.colRecordCount.ColumnEdit = Me.repDisabledTextEdit
        Me.colRecordCount.FieldName = "RecordCount"
        Me.colRecordCount.Format.FormatString = "#,##0"
        Me.colRecordCount.Format.FormatType = DevExpress.Utils.FormatType.Numeric
        Me.colRecordCount.Name = "colRecordCount"
        Me.colRecordCount.OptionsColumn.AllowEdit = False
        Me.colRecordCount.OptionsColumn.AllowSort = False
        Me.colRecordCount.OptionsFilter.AllowAutoFilter = False
        Me.colRecordCount.OptionsFilter.AllowFilter = False
        Me.colRecordCount.Visible = True
        Me.colRecordCount.VisibleIndex = 1
        '
        'colOldestRecordNumber
        '
        Me.colOldestRecordNumber.Caption = "Oldest Record Number"
        Me.colOldestRecordNumber.ColumnEdit = Me.repDisabledTextEdit
        Me.colOldestRecordNumber.FieldName = "OldestRecordNumber"
        Me.colOldestRecordNumber.Format.FormatType = DevExpress.Utils.FormatType.Numeric
        Me.colOldestRecordNumber.MinWidth = 80
        Me.colOldestRecordNumber.Name = "colOldestRecordNumber"
        Me.colOldestRecordNumber.OptionsColumn.AllowEdit = False
        Me.colOldestRecordNumber.OptionsColumn.AllowSort = False
        Me.colOldestRecordNumber.OptionsFilter.AllowAutoFilter = False
        Me.colOldestRecordNumber.OptionsFilter.AllowFilter = False
        Me.colOldestRecordNumber.Visible = True
        Me.colOldestRecordNumber.VisibleIndex = 5
        Me.colOldestRecordNumber.Width = 80
        '
        'colFileSizeKB
        '
        Me.colFileSizeKB.AppearanceCell.Options.UseTextOptions = True
        Me.colFileSizeKB.AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.colFileSizeKB.Caption = "Size"
        Me.colFileSizeKB.ColumnEdit = Me.repDisabledTextEdit
        Me.colFileSizeKB.FieldName = "FileSize"
        Me.colFileSizeKB.Format.FormatType = DevExpress.Utils.FormatType.Numeric
        Me.colFileSizeKB.Name = "colFileSizeKB"
        Me.colFileSizeKB.OptionsColumn.AllowEdit = False
        Me.colFileSizeKB.OptionsColumn.AllowSort = False
        Me.colFileSizeKB.OptionsFilter.AllowAutoFilter = False
        Me.colFileSizeKB.OptionsFilter.AllowFilter = False
        Me.colFileSizeKB.Visible = True
        Me.colFileSizeKB.VisibleIndex = 6
        '
        'colIsLogFull
        '
        Me.colIsLogFull.Caption = "Is Log Full"
        Me.colIsLogFull.ColumnEdit = Me.repDisabledTextEdit
        Me.colIsLogFull.FieldName = "IsLogFull"
        Me.colIsLogFull.Name = "colIsLogFull"
        Me.colIsLogFull.OptionsColumn.AllowEdit = False
        Me.colIsLogFull.OptionsColumn.AllowSort = False
        Me.colIsLogFull.OptionsFilter.AllowAutoFilter = False
        Me.colIsLogFull.OptionsFilter.AllowFilter = False
        Me.colIsLogFull.Visible = True
        Me.colIsLogFull.VisibleIndex = 7
        '
        'colComputerName
        '
        Me.colComputerName.Caption = "Computer Name"
        Me.colComputerName.ColumnEdit = Me.repDisabledTextEdit
        Me.colComputerName.FieldName = "ComputerName"
        Me.colComputerName.MinWidth = 40
        Me.colComputerName.Name = "colComputerName"
        Me.colComputerName.OptionsColumn.AllowEdit = False
        Me.colComputerName.OptionsColumn.AllowSort = False
        Me.colComputerName.OptionsFilter.AllowAutoFilter = False
        Me.colComputerName.OptionsFilter.AllowFilter = False
        Me.colComputerName.Visible = True
        Me.colComputerName.VisibleIndex = 8
        '
        'colType
        '
        Me.colType.Caption = "Type"
        Me.colType.ColumnEdit = Me.repDisabledTextEdit
        Me.colType.FieldName = "Type"
        Me.colType.MinWidth = 16
        Me.colType.Name = "colType"
        Me.colType.OptionsColumn.AllowEdit = False
        Me.colType.OptionsColumn.AllowSort = False
        Me.colType.OptionsFilter.AllowAutoFilter = False
        Me.colType.OptionsFilter.AllowFilter = False
        '
        'SvgImageCollection1
        '
        Me.SvgImageCollection1.Add("electronics_desktopmac", "image://svgimages/icon builder/electronics_desktopmac.svg")
        Me.SvgImageCollection1.Add("employeesummary", "image://svgimages/outlook inspired/employeesummary.svg")
        Me.SvgImageCollection1.Add("open", "image://svgimages/actions/open.svg")
        '
        'repEditorFile
        '
        Me.repEditorFile.AllowFocused = False
        Me.repEditorFile.AllowMouseWheel = False
        Me.repEditorFile.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, True, False, EditorButtonImageOptions1, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.Apps), SerializableAppearanceObject1, SerializableAppearanceObject2, SerializableAppearanceObject3, SerializableAppearanceObject4, "More...", "ShowPopup", Nothing, DevExpress.Utils.ToolTipAnchor.Default)})
        Me.repEditorFile.Name = "repEditorFile"
        Me.repEditorFile.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
        Me.repEditorFile.UseReadOnlyAppearance = False
        '
        'repEditorFolder
        '
        Me.repEditorFolder.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, True, False, EditorButtonImageOptions2, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.Apps), SerializableAppearanceObject5, SerializableAppearanceObject6, SerializableAppearanceObject7, SerializableAppearanceObject8, "More...", "ShowPopup", Nothing, DevExpress.Utils.ToolTipAnchor.Default)})
        Me.repEditorFolder.Name = "repEditorFolder"
        Me.repEditorFolder.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
        '
        'RibbonControl1
        '
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.RibbonControl1.SearchEditItem})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 16
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.Office2019
        Me.RibbonControl1.Size = New System.Drawing.Size(279, 22)
        '
        'colStatusDescription
        '
        Me.colStatusDescription.Caption = "Status Description"
        Me.colStatusDescription.FieldName = "StatusDescription"
        Me.colStatusDescription.Name = "colStatusDescription"
        Me.colStatusDescription.OptionsColumn.AllowEdit = False
        Me.colStatusDescription.OptionsColumn.AllowSort = False
        Me.colStatusDescription.Visible = True
        Me.colStatusDescription.VisibleIndex = 9
        '
        'ucComputerEventLogsTreeBrowser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TreeList1)
        Me.Controls.Add(Me.SearchControl1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.Name = "ucComputerEventLogsTreeBrowser"
        Me.Size = New System.Drawing.Size(279, 476)
        CType(Me.SearchControl1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TreeList1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.repDisabledTextEdit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SvgImageCollection1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.repEditorFile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.repEditorFolder, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SearchControl1 As DevExpress.XtraEditors.SearchControl
    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents TreeList1 As DevExpress.XtraTreeList.TreeList
    Friend WithEvents colName As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents repEditorFile As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents colFileSizeKB As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents colType As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents colCreationTime As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents colLastAccessTime As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents repEditorFolder As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents SvgImageCollection1 As DevExpress.Utils.SvgImageCollection
    Friend WithEvents colComputerName As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents colRecordCount As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents colOldestRecordNumber As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents colIsLogFull As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents colLastWriteTime As DevExpress.XtraTreeList.Columns.TreeListColumn
    Friend WithEvents repDisabledTextEdit As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents colStatusDescription As DevExpress.XtraTreeList.Columns.TreeListColumn
End Class
End Namespace
