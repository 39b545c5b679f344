<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSplashScreen
	Inherits DevExpress.XtraSplashScreen.SplashScreen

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
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSplashScreen))
		Me.pictureEdit2 = New DevExpress.XtraEditors.PictureEdit()
		Me.labelControl2 = New DevExpress.XtraEditors.LabelControl()
		Me.labelVersionInfo = New DevExpress.XtraEditors.LabelControl()
		Me.marqueeProgressBarControl1 = New DevExpress.XtraEditors.MarqueeProgressBarControl()
		Me.pictureEdit1 = New DevExpress.XtraEditors.PictureEdit()
		Me.lblLicensedUser = New DevExpress.XtraEditors.LabelControl()
		Me.lblSlogan = New DevExpress.XtraEditors.LabelControl()
		CType(Me.pictureEdit2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.marqueeProgressBarControl1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.pictureEdit1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'pictureEdit2
		'
		Me.pictureEdit2.Cursor = System.Windows.Forms.Cursors.Default
		Me.pictureEdit2.Location = New System.Drawing.Point(13, 12)
		Me.pictureEdit2.Name = "pictureEdit2"
		Me.pictureEdit2.Properties.AllowFocused = False
		Me.pictureEdit2.Properties.Appearance.BackColor = System.Drawing.Color.Transparent
		Me.pictureEdit2.Properties.Appearance.Options.UseBackColor = True
		Me.pictureEdit2.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
		Me.pictureEdit2.Properties.ShowMenu = False
		Me.pictureEdit2.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Stretch
		Me.pictureEdit2.Size = New System.Drawing.Size(546, 178)
		Me.pictureEdit2.TabIndex = 14
		'
		'labelControl2
		'
		Me.labelControl2.Location = New System.Drawing.Point(25, 203)
		Me.labelControl2.Name = "labelControl2"
		Me.labelControl2.Size = New System.Drawing.Size(50, 13)
		Me.labelControl2.TabIndex = 12
		Me.labelControl2.Text = "Starting..."
		'
		'labelVersionInfo
		'
		Me.labelVersionInfo.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
		Me.labelVersionInfo.Location = New System.Drawing.Point(25, 290)
		Me.labelVersionInfo.Name = "labelVersionInfo"
		Me.labelVersionInfo.Size = New System.Drawing.Size(0, 13)
		Me.labelVersionInfo.TabIndex = 11
		'
		'marqueeProgressBarControl1
		'
		Me.marqueeProgressBarControl1.EditValue = 0
		Me.marqueeProgressBarControl1.Location = New System.Drawing.Point(25, 227)
		Me.marqueeProgressBarControl1.Name = "marqueeProgressBarControl1"
		Me.marqueeProgressBarControl1.Size = New System.Drawing.Size(534, 12)
		Me.marqueeProgressBarControl1.TabIndex = 10
		'
		'pictureEdit1
		'
		Me.pictureEdit1.Cursor = System.Windows.Forms.Cursors.Default
		Me.pictureEdit1.EditValue = CType(resources.GetObject("pictureEdit1.EditValue"), Object)
		Me.pictureEdit1.Location = New System.Drawing.Point(394, 256)
		Me.pictureEdit1.Name = "pictureEdit1"
		Me.pictureEdit1.Properties.AllowFocused = False
		Me.pictureEdit1.Properties.Appearance.BackColor = System.Drawing.Color.Transparent
		Me.pictureEdit1.Properties.Appearance.Options.UseBackColor = True
		Me.pictureEdit1.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
		Me.pictureEdit1.Properties.ShowMenu = False
		Me.pictureEdit1.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Squeeze
		Me.pictureEdit1.Size = New System.Drawing.Size(166, 47)
		Me.pictureEdit1.TabIndex = 13
		'
		'lblLicensedUser
		'
		Me.lblLicensedUser.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
		Me.lblLicensedUser.Location = New System.Drawing.Point(25, 272)
		Me.lblLicensedUser.Name = "lblLicensedUser"
		Me.lblLicensedUser.Size = New System.Drawing.Size(70, 13)
		Me.lblLicensedUser.TabIndex = 15
		Me.lblLicensedUser.Text = "Licensed User:"
		'
		'lblSlogan
		'
		Me.lblSlogan.Appearance.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
		Me.lblSlogan.Appearance.Options.UseFont = True
		Me.lblSlogan.Location = New System.Drawing.Point(25, 253)
		Me.lblSlogan.Name = "lblSlogan"
		Me.lblSlogan.Size = New System.Drawing.Size(400, 13)
		Me.lblSlogan.TabIndex = 16
		Me.lblSlogan.Text = "Contoso Tools: home of award-winning software for MS Windows"
		'
		'frmSplashScreen
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		Me.ClientSize = New System.Drawing.Size(572, 315)
		Me.Controls.Add(Me.lblSlogan)
		Me.Controls.Add(Me.lblLicensedUser)
		Me.Controls.Add(Me.pictureEdit2)
		Me.Controls.Add(Me.pictureEdit1)
		Me.Controls.Add(Me.labelControl2)
		Me.Controls.Add(Me.labelVersionInfo)
		Me.Controls.Add(Me.marqueeProgressBarControl1)
		Me.Name = "frmSplashScreen"
		Me.Text = "Form1"
		CType(Me.pictureEdit2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.marqueeProgressBarControl1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.pictureEdit1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Private WithEvents pictureEdit2 As DevExpress.XtraEditors.PictureEdit
	Private WithEvents labelControl2 As DevExpress.XtraEditors.LabelControl
	Private WithEvents labelVersionInfo As DevExpress.XtraEditors.LabelControl
	Private WithEvents marqueeProgressBarControl1 As DevExpress.XtraEditors.MarqueeProgressBarControl
	Private WithEvents pictureEdit1 As DevExpress.XtraEditors.PictureEdit
	Private WithEvents lblLicensedUser As DevExpress.XtraEditors.LabelControl
	Private WithEvents lblSlogan As DevExpress.XtraEditors.LabelControl
End Class
