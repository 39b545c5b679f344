Imports DevExpress.DashboardWin

Namespace XtraDataSources.DashboardWizardWizardCustomization

    ''' <summary>
    ''' Customizes the dashboard designer's data source wizard: a file chosen before the wizard is
    ''' shown (OpenFilePath) becomes the wizard's data source, once.
    ''' </summary>
    Public NotInheritable Class DataSourceWizardCustomization
        Private Sub New()
        End Sub

        Public Shared Property OpenFilePath As String

        ''' <summary>
        ''' Handler of DashboardDesigner.CustomizeDataSourceWizard.
        ''' </summary>
        Public Shared Sub CustomizeDataSourceWizard(sender As Object, e As CustomizeDataSourceWizardEventArgs)
            e.FileName = OpenFilePath
            OpenFilePath = Nothing
        End Sub
    End Class
End Namespace
