Imports DevExpress.Utils.Menu

''' <summary>
''' The context menu of a file or folder at the mouse position. The desktop shell's own menu is a
''' Windows host; the menu shown here is the program's menu for a path (open, copy path, open
''' location, share, e-mail...).
''' </summary>
Public NotInheritable Class WinShellContextMenu
    Private Sub New()
    End Sub

    Public Shared Sub ShowContextMenu(fileOrFolderPath As String)
        Dim root As New DXPopupMenu
        ContextMenuHelpers.ImportMenuItemsForFilePath(root, fileOrFolderPath)
        If root.Items.Count > 0 Then
            Dim skinMenuMan As New SkinMenuManager(DevExpress.LookAndFeel.UserLookAndFeel.Default)
            skinMenuMan.ShowPopupMenu(root, If(Form.ActiveForm, GlobalProperties.AppForms?.MainForm), Control.MousePosition)
        End If
    End Sub
End Class
