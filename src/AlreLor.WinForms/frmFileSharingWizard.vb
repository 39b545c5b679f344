Imports System.IO
Imports System.Reflection
Imports DevExpress.XtraEditors

''' <summary>
''' Shares files through one of the file sender services (local folder, FTP, cloud drives, SQL
''' Server, e-mail...): the user picks the files and a service, sets the service's options in the
''' property grid and shares. A file is written by its export delegate just before it is sent.
''' The services come from the file sender library (AlreLor.Shared.FileSender) the program ships.
''' </summary>
Public Class frmFileSharingWizard
    Inherits XtraForm

    ''' <summary>
    ''' A file to share and the action that writes it to the given path.
    ''' </summary>
    Public Class FileExportDelegate
        Public Property FilePath As String
        Public Property ExportDelegate As Action(Of String)

        Public Overrides Function ToString() As String
            Return Path.GetFileName(FilePath)
        End Function
    End Class

    Public Const FileSenderAssemblyName As String = "AlreLor.Shared.FileSender"
    Public Const FileSenderServiceTypeName As String = "AlreLor.Shared.FileSender.FileSenderService"

    Friend WithEvents lstFiles As CheckedListBox
    Friend WithEvents cmbServices As ComboBox
    Friend WithEvents grdOptions As System.Windows.Forms.PropertyGrid
    Friend WithEvents btnShare As SimpleButton
    Friend WithEvents btnClose As SimpleButton

    Private m_Files As List(Of FileExportDelegate) = New List(Of FileExportDelegate)

    Public Sub New()
        Dim lblFiles As New LabelControl() With {.Text = "Files to share:", .Location = New Point(12, 12)}
        lstFiles = New CheckedListBox() With {.Location = New Point(12, 32), .Size = New Size(456, 90), .CheckOnClick = True, .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top}
        Dim lblService As New LabelControl() With {.Text = "Share with:", .Location = New Point(12, 134)}
        cmbServices = New ComboBox() With {.Location = New Point(100, 130), .Width = 368, .DropDownStyle = ComboBoxStyle.DropDownList, .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top}
        grdOptions = New System.Windows.Forms.PropertyGrid() With {.Location = New Point(12, 162), .Size = New Size(456, 250), .ToolbarVisible = False, .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top Or AnchorStyles.Bottom}
        btnShare = New SimpleButton() With {.Text = "Share", .Location = New Point(312, 420), .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
        btnClose = New SimpleButton() With {.Text = "Close", .DialogResult = DialogResult.Cancel, .Location = New Point(393, 420), .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
        ' The size first, so that the anchored controls keep their places.
        Me.ClientSize = New Size(480, 454)
        Me.Controls.AddRange({lblFiles, lstFiles, lblService, cmbServices, grdOptions, btnShare, btnClose})
        Me.CancelButton = btnClose
        Me.Text = "Share files"
        Me.StartPosition = FormStartPosition.CenterParent
        cmbServices.DisplayMember = "ServiceName"
    End Sub

    Public Property Files As List(Of FileExportDelegate)
        Get
            Return m_Files
        End Get
        Set(value As List(Of FileExportDelegate))
            m_Files = If(value, New List(Of FileExportDelegate))
            lstFiles.Items.Clear()
            For Each f In m_Files
                lstFiles.Items.Add(f, True)
            Next
        End Set
    End Property

    ''' <summary>
    ''' The file sender services of the file sender library, or an empty list when the library
    ''' is not there.
    ''' </summary>
    Public Shared Function GetFileSenderServices() As IList
        Dim asm As Assembly = Nothing
        Try
            asm = Assembly.Load(FileSenderAssemblyName)
        Catch ex As Exception
            GlobalProperties.Logger?.Debug(ex)
        End Try
        Dim serviceType As Type = asm?.GetType(FileSenderServiceTypeName)
        If serviceType Is Nothing Then Return New ArrayList()
        Return CType(serviceType.GetMethod("GetServices").Invoke(Nothing, Nothing), IList)
    End Function

    Private Sub frmFileSharingWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            For Each svc In GetFileSenderServices()
                cmbServices.Items.Add(svc)
            Next
            If cmbServices.Items.Count > 0 Then cmbServices.SelectedIndex = 0
            btnShare.Enabled = cmbServices.Items.Count > 0
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub cmbServices_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbServices.SelectedIndexChanged
        grdOptions.SelectedObject = cmbServices.SelectedItem
    End Sub

    Private Async Sub btnShare_Click(sender As Object, e As EventArgs) Handles btnShare.Click
        Dim svc As Object = cmbServices.SelectedItem
        If svc Is Nothing Then Return
        Dim selected = lstFiles.CheckedItems.Cast(Of FileExportDelegate).ToList()
        If selected.Count = 0 Then
            GlobalProperties.MessageBoxes.ShowError("Please select at least one file to share.", Me.Text)
            Return
        End If
        btnShare.Enabled = False
        Me.UseWaitCursor = True
        Try
            ' Each file is written by its export delegate first.
            For Each f In selected
                f.ExportDelegate?.Invoke(f.FilePath)
            Next
            Dim svcFiles As List(Of String) = CType(svc.Files, List(Of String))
            svcFiles.Clear()
            svcFiles.AddRange(selected.Select(Function(f) f.FilePath))
            Dim message As String = Await CType(svc.SendFilesAsync(), Task(Of String))
            GlobalProperties.MessageBoxes.ShowInfo(message, Me.Text)
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(If(TypeOf ex Is TargetInvocationException, ex.InnerException, ex))
        Finally
            Me.UseWaitCursor = False
            btnShare.Enabled = True
        End Try
    End Sub
End Class
