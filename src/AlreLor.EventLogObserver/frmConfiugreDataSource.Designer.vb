Imports AlreLor.WinForms
Imports DevExpress.XtraEditors

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfiugreDataSource
    Inherits XtraForm

    'Form overrides dispose to clean up the component list.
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
        Dim EditorButtonImageOptions3 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject9 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject10 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject11 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject12 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim EditorButtonImageOptions4 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject13 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject14 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject15 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject16 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfiugreDataSource))
        Dim EditorButtonImageOptions5 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject17 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject18 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject19 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject20 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Me.chkOpenSqlEditorOnExit = New DevExpress.XtraEditors.CheckEdit()
        Me.btnOk = New DevExpress.XtraEditors.SimpleButton()
        Me.btnCancel = New DevExpress.XtraEditors.SimpleButton()
        Me.txtOffset = New DevExpress.XtraEditors.TextEdit()
        Me.FilterEditorControl1 = New DevExpress.DataAccess.UI.FilterEditorControl()
        Me.LabelControl5 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl4 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl3 = New DevExpress.XtraEditors.LabelControl()
        Me.ddlOrderBy = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.ddlDesceding = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.chkDistinct = New DevExpress.XtraEditors.CheckEdit()
        Me.lstColumns = New DevExpress.XtraEditors.CheckedListBoxControl()
        Me.chkAllAvailibleColumns = New DevExpress.XtraEditors.CheckEdit()
        Me.txtLimit = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.txtStreamProperties = New DevExpress.XtraEditors.ButtonEdit()
        Me.LabelControl2 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl6 = New DevExpress.XtraEditors.LabelControl()
        Me.txtStreamURI = New DevExpress.XtraEditors.ButtonEdit()
        Me.lblInputType = New DevExpress.XtraEditors.LabelControl()
        CType(Me.chkOpenSqlEditorOnExit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtOffset.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ddlOrderBy.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ddlDesceding.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkDistinct.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lstColumns, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkAllAvailibleColumns.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtLimit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtStreamProperties.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtStreamURI.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkOpenSqlEditorOnExit
        '
        Me.chkOpenSqlEditorOnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkOpenSqlEditorOnExit.Location = New System.Drawing.Point(12, 520)
        Me.chkOpenSqlEditorOnExit.Name = "chkOpenSqlEditorOnExit"
        Me.chkOpenSqlEditorOnExit.Properties.Caption = "Open the custom query editor "
        Me.chkOpenSqlEditorOnExit.Size = New System.Drawing.Size(204, 19)
        Me.chkOpenSqlEditorOnExit.TabIndex = 10
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(579, 516)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(87, 23)
        Me.btnOk.TabIndex = 11
        Me.btnOk.Text = "Reload data"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(683, 516)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(87, 23)
        Me.btnCancel.TabIndex = 12
        Me.btnCancel.Text = "Close"
        '
        'txtOffset
        '
        Me.txtOffset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtOffset.Location = New System.Drawing.Point(328, 411)
        Me.txtOffset.Name = "txtOffset"
        Me.txtOffset.Properties.AllowNullInput = DevExpress.Utils.DefaultBoolean.[True]
        Me.txtOffset.Properties.EditFormat.FormatString = "0"
        Me.txtOffset.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        Me.txtOffset.Properties.Mask.EditMask = "d"
        Me.txtOffset.Properties.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.Numeric
        Me.txtOffset.Properties.NullValuePrompt = "Starting from row"
        Me.txtOffset.Properties.NullValuePromptShowForEmptyValue = True
        Me.txtOffset.Size = New System.Drawing.Size(100, 20)
        Me.txtOffset.TabIndex = 7
        '
        'FilterEditorControl1
        '
        Me.FilterEditorControl1.ActiveView = DevExpress.XtraFilterEditor.FilterEditorActiveView.Text
        Me.FilterEditorControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FilterEditorControl1.AppearanceEmptyValueColor = System.Drawing.Color.Empty
        Me.FilterEditorControl1.AppearanceFieldNameColor = System.Drawing.Color.Empty
        Me.FilterEditorControl1.AppearanceGroupOperatorColor = System.Drawing.Color.Empty
        Me.FilterEditorControl1.AppearanceOperatorColor = System.Drawing.Color.Empty
        Me.FilterEditorControl1.AppearanceValueColor = System.Drawing.Color.Empty
        Me.FilterEditorControl1.Location = New System.Drawing.Point(378, 118)
        Me.FilterEditorControl1.Name = "FilterEditorControl1"
        Me.FilterEditorControl1.ShowCustomFunctions = DevExpress.Utils.DefaultBoolean.[True]
        Me.FilterEditorControl1.ShowDateTimeFunctions = DevExpress.XtraEditors.DateTimeFunctionsShowMode.AccordingToFilterType
        Me.FilterEditorControl1.ShowFunctions = False
        Me.FilterEditorControl1.ShowOperandTypeIcon = True
        Me.FilterEditorControl1.Size = New System.Drawing.Size(392, 247)
        Me.FilterEditorControl1.TabIndex = 5
        Me.FilterEditorControl1.Text = "Filter settings"
        Me.FilterEditorControl1.UseMenuForOperandsAndOperators = False
        '
        'LabelControl5
        '
        Me.LabelControl5.Location = New System.Drawing.Point(378, 99)
        Me.LabelControl5.Name = "LabelControl5"
        Me.LabelControl5.Size = New System.Drawing.Size(87, 13)
        Me.LabelControl5.TabIndex = 4
        Me.LabelControl5.Text = "Filter data on load"
        '
        'LabelControl4
        '
        Me.LabelControl4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelControl4.Location = New System.Drawing.Point(221, 414)
        Me.LabelControl4.Name = "LabelControl4"
        Me.LabelControl4.Size = New System.Drawing.Size(101, 13)
        Me.LabelControl4.TabIndex = 7
        Me.LabelControl4.Text = "Starting with row no."
        '
        'LabelControl3
        '
        Me.LabelControl3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelControl3.Location = New System.Drawing.Point(12, 414)
        Me.LabelControl3.Name = "LabelControl3"
        Me.LabelControl3.Size = New System.Drawing.Size(52, 13)
        Me.LabelControl3.TabIndex = 5
        Me.LabelControl3.Text = "Select only"
        '
        'ddlOrderBy
        '
        Me.ddlOrderBy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ddlOrderBy.Location = New System.Drawing.Point(70, 462)
        Me.ddlOrderBy.Name = "ddlOrderBy"
        Me.ddlOrderBy.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.ddlOrderBy.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.ddlOrderBy.Size = New System.Drawing.Size(236, 20)
        Me.ddlOrderBy.TabIndex = 8
        '
        'LabelControl1
        '
        Me.LabelControl1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelControl1.Location = New System.Drawing.Point(12, 465)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(39, 13)
        Me.LabelControl1.TabIndex = 9
        Me.LabelControl1.Text = "Sort by:"
        '
        'ddlDesceding
        '
        Me.ddlDesceding.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ddlDesceding.EditValue = "Ascending"
        Me.ddlDesceding.Location = New System.Drawing.Point(328, 462)
        Me.ddlDesceding.Name = "ddlDesceding"
        Me.ddlDesceding.Properties.AllowNullInput = DevExpress.Utils.DefaultBoolean.[False]
        Me.ddlDesceding.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.ddlDesceding.Properties.Items.AddRange(New Object() {"Ascending", "Descending"})
        Me.ddlDesceding.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.ddlDesceding.Size = New System.Drawing.Size(108, 20)
        Me.ddlDesceding.TabIndex = 9
        '
        'chkDistinct
        '
        Me.chkDistinct.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkDistinct.Location = New System.Drawing.Point(175, 93)
        Me.chkDistinct.Name = "chkDistinct"
        Me.chkDistinct.Properties.Caption = "Select only distinct values"
        Me.chkDistinct.Size = New System.Drawing.Size(180, 19)
        Me.chkDistinct.TabIndex = 2
        '
        'lstColumns
        '
        Me.lstColumns.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lstColumns.CheckOnClick = True
        Me.lstColumns.Location = New System.Drawing.Point(12, 118)
        Me.lstColumns.Name = "lstColumns"
        Me.lstColumns.Size = New System.Drawing.Size(343, 247)
        Me.lstColumns.TabIndex = 3
        '
        'chkAllAvailibleColumns
        '
        Me.chkAllAvailibleColumns.EditValue = True
        Me.chkAllAvailibleColumns.Location = New System.Drawing.Point(12, 93)
        Me.chkAllAvailibleColumns.Name = "chkAllAvailibleColumns"
        Me.chkAllAvailibleColumns.Properties.Caption = "Select all columns (*)"
        Me.chkAllAvailibleColumns.Size = New System.Drawing.Size(157, 19)
        Me.chkAllAvailibleColumns.TabIndex = 1
        '
        'txtLimit
        '
        Me.txtLimit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtLimit.Location = New System.Drawing.Point(70, 411)
        Me.txtLimit.Name = "txtLimit"
        Me.txtLimit.Properties.AllowNullInput = DevExpress.Utils.DefaultBoolean.[True]
        Me.txtLimit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.txtLimit.Properties.EditFormat.FormatString = "0"
        Me.txtLimit.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        Me.txtLimit.Properties.Items.AddRange(New Object() {"", "100", "500", "1000", "5000", "10000", "50000", "100000", "500000", "1000000"})
        Me.txtLimit.Properties.NullValuePrompt = "No. of rows to load"
        Me.txtLimit.Properties.NullValuePromptShowForEmptyValue = True
        Me.txtLimit.Size = New System.Drawing.Size(114, 20)
        Me.txtLimit.TabIndex = 6
        '
        'txtStreamProperties
        '
        Me.txtStreamProperties.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtStreamProperties.Location = New System.Drawing.Point(136, 46)
        Me.txtStreamProperties.Name = "txtStreamProperties"
        EditorButtonImageOptions3.Image = My.Resources.Resources.properties_16x161
        EditorButtonImageOptions4.Image = My.Resources.Resources.grid_16x161
        Me.txtStreamProperties.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis, "Open files", -1, True, False, False, EditorButtonImageOptions1, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject1, SerializableAppearanceObject2, SerializableAppearanceObject3, SerializableAppearanceObject4, "Select files to add to the path", "Open", Nothing, DevExpress.Utils.ToolTipAnchor.[Default]), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.DropDown, "Input Type", -1, True, True, False, EditorButtonImageOptions2, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject5, SerializableAppearanceObject6, SerializableAppearanceObject7, SerializableAppearanceObject8, "", "InputType", Nothing, DevExpress.Utils.ToolTipAnchor.[Default]), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "Data source properties", -1, True, True, False, EditorButtonImageOptions3, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject9, SerializableAppearanceObject10, SerializableAppearanceObject11, SerializableAppearanceObject12, "Configure data source properties.", "Properties", Nothing, DevExpress.Utils.ToolTipAnchor.[Default]), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "Preview data", -1, True, True, False, EditorButtonImageOptions4, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject13, SerializableAppearanceObject14, SerializableAppearanceObject15, SerializableAppearanceObject16, "", "Preview", Nothing, DevExpress.Utils.ToolTipAnchor.[Default])})
        Me.txtStreamProperties.Size = New System.Drawing.Size(541, 22)
        Me.txtStreamProperties.TabIndex = 1
        '
        'LabelControl2
        '
        Me.LabelControl2.Location = New System.Drawing.Point(12, 50)
        Me.LabelControl2.Name = "LabelControl2"
        Me.LabelControl2.Size = New System.Drawing.Size(114, 13)
        Me.LabelControl2.TabIndex = 17
        Me.LabelControl2.Text = "Data source properties:"
        Me.LabelControl2.ToolTip = resources.GetString("LabelControl2.ToolTip")
        '
        'LabelControl6
        '
        Me.LabelControl6.Location = New System.Drawing.Point(12, 12)
        Me.LabelControl6.Name = "LabelControl6"
        Me.LabelControl6.Size = New System.Drawing.Size(87, 13)
        Me.LabelControl6.TabIndex = 17
        Me.LabelControl6.Text = "Data source path:"
        Me.LabelControl6.ToolTip = resources.GetString("LabelControl6.ToolTip")
        '
        'txtStreamURI
        '
        Me.txtStreamURI.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtStreamURI.Location = New System.Drawing.Point(136, 9)
        Me.txtStreamURI.Name = "txtStreamURI"
        Me.txtStreamURI.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis, "Open files", -1, True, True, False, EditorButtonImageOptions5, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject17, SerializableAppearanceObject18, SerializableAppearanceObject19, SerializableAppearanceObject20, "Select files to add to the path", "Open", Nothing, DevExpress.Utils.ToolTipAnchor.[Default])})
        Me.txtStreamURI.Size = New System.Drawing.Size(541, 20)
        Me.txtStreamURI.TabIndex = 0
        '
        'lblInputType
        '
        Me.lblInputType.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInputType.Location = New System.Drawing.Point(683, 50)
        Me.lblInputType.Name = "lblInputType"
        Me.lblInputType.Size = New System.Drawing.Size(18, 13)
        Me.lblInputType.TabIndex = 18
        Me.lblInputType.Text = "EVT"
        Me.lblInputType.ToolTip = "Input type"
        '
        'frmConfiugreDataSource
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(782, 551)
        Me.Controls.Add(Me.lblInputType)
        Me.Controls.Add(Me.LabelControl6)
        Me.Controls.Add(Me.LabelControl2)
        Me.Controls.Add(Me.txtStreamURI)
        Me.Controls.Add(Me.txtStreamProperties)
        Me.Controls.Add(Me.chkAllAvailibleColumns)
        Me.Controls.Add(Me.lstColumns)
        Me.Controls.Add(Me.chkDistinct)
        Me.Controls.Add(Me.ddlDesceding)
        Me.Controls.Add(Me.ddlOrderBy)
        Me.Controls.Add(Me.txtOffset)
        Me.Controls.Add(Me.FilterEditorControl1)
        Me.Controls.Add(Me.LabelControl5)
        Me.Controls.Add(Me.LabelControl4)
        Me.Controls.Add(Me.LabelControl1)
        Me.Controls.Add(Me.LabelControl3)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.chkOpenSqlEditorOnExit)
        Me.Controls.Add(Me.txtLimit)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmConfiugreDataSource"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Data source configuration"
        CType(Me.chkOpenSqlEditorOnExit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtOffset.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ddlOrderBy.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ddlDesceding.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkDistinct.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lstColumns, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkAllAvailibleColumns.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtLimit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtStreamProperties.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtStreamURI.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkOpenSqlEditorOnExit As CheckEdit
    Friend WithEvents btnOk As SimpleButton
    Friend WithEvents btnCancel As SimpleButton
    Friend WithEvents txtOffset As TextEdit
    Friend WithEvents FilterEditorControl1 As DevExpress.DataAccess.UI.FilterEditorControl
    Friend WithEvents LabelControl5 As LabelControl
    Friend WithEvents LabelControl4 As LabelControl
    Friend WithEvents LabelControl3 As LabelControl
    Friend WithEvents ddlOrderBy As ComboBoxEdit
    Friend WithEvents LabelControl1 As LabelControl
    Friend WithEvents ddlDesceding As ComboBoxEdit
    Friend WithEvents chkDistinct As CheckEdit
    Friend WithEvents lstColumns As CheckedListBoxControl
    Friend WithEvents chkAllAvailibleColumns As CheckEdit
    Friend WithEvents txtLimit As ComboBoxEdit
    Friend WithEvents txtStreamProperties As ButtonEdit
    Friend WithEvents LabelControl2 As LabelControl
    Friend WithEvents LabelControl6 As LabelControl
    Friend WithEvents txtStreamURI As ButtonEdit
    Friend WithEvents lblInputType As LabelControl
End Class
