<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDocumentViewer
    Inherits DevExpress.XtraEditors.XtraForm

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
    Friend WithEvents RichEditControl1 As DevExpress.XtraRichEdit.RichEditControl

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDocumentViewer))
        Me.RichEditControl1 = New DevExpress.XtraRichEdit.RichEditControl()
        Me.SuspendLayout()
        '
        'RichEditControl1
        '
        Me.RichEditControl1.ActiveViewType = DevExpress.XtraRichEdit.RichEditViewType.Simple
        Me.RichEditControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RichEditControl1.LayoutUnit = DevExpress.XtraRichEdit.DocumentLayoutUnit.Pixel
        Me.RichEditControl1.Location = New System.Drawing.Point(11, 14)
        Me.RichEditControl1.Name = "RichEditControl1"
        Me.RichEditControl1.Options.Behavior.Copy = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.Behavior.CreateNew = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.Behavior.Cut = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.Behavior.Drag = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.Behavior.Drop = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.Behavior.FontSource = DevExpress.XtraRichEdit.RichEditBaseValueSource.Control
        Me.RichEditControl1.Options.Behavior.Open = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.Behavior.Paste = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.Behavior.Printing = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.Behavior.Save = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.Behavior.SaveAs = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.Behavior.ShowPopupMenu = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.Behavior.Zooming = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Me.RichEditControl1.Options.HorizontalScrollbar.Visibility = DevExpress.XtraRichEdit.RichEditScrollbarVisibility.Hidden
        Me.RichEditControl1.Options.Hyperlinks.ModifierKeys = System.Windows.Forms.Keys.None
        Me.RichEditControl1.Options.Hyperlinks.ShowToolTip = False
        Me.RichEditControl1.ReadOnly = True
        Me.RichEditControl1.ShowCaretInReadOnly = False
        Me.RichEditControl1.Size = New System.Drawing.Size(963, 485)
        Me.RichEditControl1.TabIndex = 0
        Me.RichEditControl1.Views.SimpleView.AdjustColorsToSkins = True
        '
        'frmDocumentViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(986, 515)
        Me.Controls.Add(Me.RichEditControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmDocumentViewer"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Document Viewer"
        Me.ResumeLayout(False)

    End Sub

End Class
