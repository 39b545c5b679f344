Imports DevExpress.DataAccess.Sql

Namespace XtraDataSources

    ''' <summary>
    ''' The saved data connections of the program (files in the user's DataSources folder).
    ''' </summary>
    Public NotInheritable Class XtraDataSourcesHelpers
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DefaultConnectionStorageService As New FileDataSourcesStorageSercive()

        ''' <summary>
        ''' Opens a saved connection file in the properties window and writes it back on OK.
        ''' </summary>
        Public Shared Function EditSavedConnection(fileName As String, owner As IWin32Window) As Boolean
            Dim connection As SqlDataConnection = FileDataSourcesStorageSercive.GetConnectionFromFile(fileName)
            If connection Is Nothing Then
                GlobalProperties.MessageBoxes.ShowError($"The data connection file {IO.Path.GetFileName(fileName)} can not be read.", "")
                Return False
            End If
            Using frm As New frmProperties() With {.ShowCancelButton = True, .SelectedObject = connection, .Caption = "Data connection: " & connection.Name}
                If frm.ShowDialog(owner) <> DialogResult.OK Then Return False
            End Using
            FileDataSourcesStorageSercive.SaveConnection(fileName, connection)
            Return True
        End Function
    End Class

End Namespace
