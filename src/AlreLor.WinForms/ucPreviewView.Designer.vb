Imports DevExpress.XtraRichEdit

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucPreviewView
    Inherits AlreLor.WinForms.ucOutputWindow

    Private Sub InitializeComponent()
        Me.SuspendLayout()

        With RichEditCtl
            .ReadOnly = True
            .Options.Behavior.FontSource = RichEditBaseValueSource.Control
            .Options.CopyPaste.InsertOptions = DevExpress.XtraRichEdit.API.Native.InsertOptions.KeepTextOnly
            .Options.Export.Html.CssPropertiesExportType = DevExpress.XtraRichEdit.Export.Html.CssPropertiesExportType.Style
            .Options.Export.Html.DefaultCharacterPropertiesExportToCss = True
            .Options.Export.Html.EmbedImages = True
            .Options.Layout.SimpleView.AllowTablesToExtendIntoMargins = False

            .Options.Hyperlinks.ModifierKeys = Keys.None


            .Views.SimpleView.AllowDisplayLineNumbers = False
            .Views.SimpleView.AdjustColorsToSkins = True
            .Views.SimpleView.WordWrap = True

        End With


        '
        'ucGridDataPreview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Name = "ucGridDataPreview"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
