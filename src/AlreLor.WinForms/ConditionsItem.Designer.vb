Partial Class ConditionsItem
    Inherits DevExpress.XtraEditors.XtraUserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Control Designer
    Private components As System.ComponentModel.Container = Nothing

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    Friend WithEvents PropertyGridControl1 As DevExpress.XtraVerticalGrid.PropertyGridControl
    Private WithEvents SimpleButton1 As DevExpress.XtraEditors.SimpleButton
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConditionsItem))
        Me.label1 = New System.Windows.Forms.Label()
        Me.icbCondition = New DevExpress.XtraEditors.ImageComboBoxEdit()
        Me.lbVal1 = New System.Windows.Forms.Label()
        Me.lbVal2 = New System.Windows.Forms.Label()
        Me.ceRow = New DevExpress.XtraEditors.CheckEdit()
        Me.label4 = New System.Windows.Forms.Label()
        Me.PropertyGridControl1 = New DevExpress.XtraVerticalGrid.PropertyGridControl()
        Me.SimpleButton1 = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.icbCondition.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ceRow.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PropertyGridControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'label1
        '
        Me.label1.Location = New System.Drawing.Point(9, 10)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(89, 25)
        Me.label1.TabIndex = 1
        Me.label1.Text = "Condition:"
        Me.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'icbCondition
        '
        Me.icbCondition.EditValue = "imageComboBoxEdit1"
        Me.icbCondition.Location = New System.Drawing.Point(121, 10)
        Me.icbCondition.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.icbCondition.Name = "icbCondition"
        Me.icbCondition.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.icbCondition.Properties.DropDownRows = 10
        Me.icbCondition.Size = New System.Drawing.Size(196, 22)
        Me.icbCondition.TabIndex = 2
        '
        'lbVal1
        '
        Me.lbVal1.Location = New System.Drawing.Point(9, 39)
        Me.lbVal1.Name = "lbVal1"
        Me.lbVal1.Size = New System.Drawing.Size(89, 25)
        Me.lbVal1.TabIndex = 3
        Me.lbVal1.Text = "Value 1:"
        Me.lbVal1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbVal2
        '
        Me.lbVal2.Location = New System.Drawing.Point(9, 69)
        Me.lbVal2.Name = "lbVal2"
        Me.lbVal2.Size = New System.Drawing.Size(89, 25)
        Me.lbVal2.TabIndex = 4
        Me.lbVal2.Text = "Value 2:"
        Me.lbVal2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ceRow
        '
        Me.ceRow.Location = New System.Drawing.Point(8, 134)
        Me.ceRow.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.ceRow.Name = "ceRow"
        Me.ceRow.Properties.Caption = "Apply to Row"
        Me.ceRow.Size = New System.Drawing.Size(308, 20)
        Me.ceRow.TabIndex = 6
        '
        'label4
        '
        Me.label4.Location = New System.Drawing.Point(7, 161)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(107, 25)
        Me.label4.TabIndex = 7
        Me.label4.Text = "Appearance:"
        Me.label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PropertyGridControl1
        '
        Me.PropertyGridControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PropertyGridControl1.Location = New System.Drawing.Point(0, 190)
        Me.PropertyGridControl1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.PropertyGridControl1.Name = "PropertyGridControl1"
        Me.PropertyGridControl1.OptionsView.MinRowAutoHeight = 12
        Me.PropertyGridControl1.Size = New System.Drawing.Size(380, 395)
        Me.PropertyGridControl1.TabIndex = 0
        '
        'SimpleButton1
        '
        Me.SimpleButton1.ImageOptions.Image = CType(resources.GetObject("SimpleButton1.ImageOptions.Image"), System.Drawing.Image)
        Me.SimpleButton1.Location = New System.Drawing.Point(121, 97)
        Me.SimpleButton1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.SimpleButton1.Name = "SimpleButton1"
        Me.SimpleButton1.Size = New System.Drawing.Size(155, 30)
        Me.SimpleButton1.TabIndex = 5
        Me.SimpleButton1.Text = "Change exoression"
        '
        'ConditionsItem
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SimpleButton1)
        Me.Controls.Add(Me.PropertyGridControl1)
        Me.Controls.Add(Me.label4)
        Me.Controls.Add(Me.ceRow)
        Me.Controls.Add(Me.lbVal2)
        Me.Controls.Add(Me.lbVal1)
        Me.Controls.Add(Me.icbCondition)
        Me.Controls.Add(Me.label1)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "ConditionsItem"
        Me.Padding = New System.Windows.Forms.Padding(5, 5, 5, 5)
        Me.Size = New System.Drawing.Size(388, 593)
        CType(Me.icbCondition.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ceRow.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PropertyGridControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private label1 As System.Windows.Forms.Label
    Private WithEvents icbCondition As DevExpress.XtraEditors.ImageComboBoxEdit
    Private WithEvents ceRow As DevExpress.XtraEditors.CheckEdit
    Private label4 As System.Windows.Forms.Label
    Private lbVal1 As System.Windows.Forms.Label
    Private lbVal2 As System.Windows.Forms.Label
End Class
