<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmDashboardSaveOptions
  Inherits DevExpress.XtraEditors.XtraForm

  'Form reemplaza a Dispose para limpiar la lista de componentes.
  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Requerido por el Diseñador de Windows Forms
  Private components As System.ComponentModel.IContainer

  'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
  'Se puede modificar usando el Diseñador de Windows Forms.  
  'No lo modifique con el editor de código.
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.UcFlags1 = New AlreLor.WinForms.ucFlags()
    Me.btnCancel = New DevExpress.XtraEditors.SimpleButton()
    Me.btnOk = New DevExpress.XtraEditors.SimpleButton()
    Me.TextEdit1 = New DevExpress.XtraEditors.TextEdit()
    Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
    CType(Me.TextEdit1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'UcFlags1
    '
    Me.UcFlags1.Localize = False
    Me.UcFlags1.Location = New System.Drawing.Point(12, 12)
    Me.UcFlags1.Name = "UcFlags1"
    Me.UcFlags1.Size = New System.Drawing.Size(296, 147)
    Me.UcFlags1.TabIndex = 1
    Me.UcFlags1.Value = CType(0, Long)
    '
    'btnCancel
    '
    Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.Location = New System.Drawing.Point(226, 230)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(82, 34)
    Me.btnCancel.TabIndex = 4
    Me.btnCancel.Text = "Cancel"
    '
    'btnOk
    '
    Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btnOk.Location = New System.Drawing.Point(138, 230)
    Me.btnOk.Name = "btnOk"
    Me.btnOk.Size = New System.Drawing.Size(82, 34)
    Me.btnOk.TabIndex = 3
    Me.btnOk.Text = "OK"
    '
    'TextEdit1
    '
    Me.TextEdit1.Location = New System.Drawing.Point(12, 189)
    Me.TextEdit1.Name = "TextEdit1"
    Me.TextEdit1.Size = New System.Drawing.Size(296, 20)
    Me.TextEdit1.TabIndex = 2
    '
    'LabelControl1
    '
    Me.LabelControl1.Location = New System.Drawing.Point(13, 169)
    Me.LabelControl1.Name = "LabelControl1"
    Me.LabelControl1.Size = New System.Drawing.Size(269, 13)
    Me.LabelControl1.TabIndex = 26
    Me.LabelControl1.Text = "Password-protect the Dashboard (encrypt the package)"
    '
    'frmDashboardSaveOptions
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(320, 276)
    Me.Controls.Add(Me.LabelControl1)
    Me.Controls.Add(Me.TextEdit1)
    Me.Controls.Add(Me.btnCancel)
    Me.Controls.Add(Me.btnOk)
    Me.Controls.Add(Me.UcFlags1)
    Me.Name = "frmDashboardSaveOptions"
    Me.ShowIcon = False
    Me.Text = "Save Dashboard Options"
    CType(Me.TextEdit1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

  Friend WithEvents UcFlags1 As AlreLor.WinForms.ucFlags
  Friend WithEvents btnCancel As DevExpress.XtraEditors.SimpleButton
  Friend WithEvents btnOk As DevExpress.XtraEditors.SimpleButton
  Friend WithEvents TextEdit1 As DevExpress.XtraEditors.TextEdit
  Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
End Class
