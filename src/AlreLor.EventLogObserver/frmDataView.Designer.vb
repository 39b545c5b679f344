<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmDataView
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDataView))
        Me.UcDatasetGridView1 = New AlreLor.WinForms.ucDatasetGridView()
        Me.SuspendLayout()
        '
        'UcDatasetGridView1
        '
        Me.UcDatasetGridView1.ActiveGridControl = Nothing
        Me.UcDatasetGridView1.ActiveGridView = Nothing
        Me.UcDatasetGridView1.Caption = "Dataset View"
        Me.UcDatasetGridView1.DataSource = Nothing
        Me.UcDatasetGridView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcDatasetGridView1.DoubleClickCommandString = Nothing
        Me.UcDatasetGridView1.GridLayout = Nothing
        Me.UcDatasetGridView1.Location = New System.Drawing.Point(0, 0)
        Me.UcDatasetGridView1.Name = "UcDatasetGridView1"
        Me.UcDatasetGridView1.ShowRelationshipChildTables = True
        Me.UcDatasetGridView1.Size = New System.Drawing.Size(800, 450)
        Me.UcDatasetGridView1.TabIndex = 0
        Me.UcDatasetGridView1.UsePrintingSystem = True
        '
        'frmDataView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.UcDatasetGridView1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmDataView"
        Me.Text = "frmDataView"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents UcDatasetGridView1 As AlreLor.WinForms.ucDatasetGridView
End Class
