''' <summary>
''' Dialog for choosing how a dashboard file is saved. On load it sets up the dialog layout and
''' button icons, masks the password box, and fills the flags editor and password from
''' DashboardOptions, creating a default DbFileOptions if none was assigned. OK copies the edited
''' flags and password back into that same DashboardOptions object and closes with DialogResult.OK,
''' so callers read the result from the property. Cancel closes without copying anything.
''' </summary>
Public Class frmDashboardSaveOptions

  Public Property DashboardOptions As EventLogObserverCommon.EventLogObserverFile.DbFileOptions = Nothing

  Private Sub frmDashboardSaveOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
    Me.AcceptButton = btnOk
    Me.CancelButton = btnCancel
    Me.StartPosition = FormStartPosition.CenterParent

    btnOk.ImageOptions.Image = AlreLor.WinForms.SkinHelpers.Instance.GetCommonImage16x16(WinForms.SkinHelpers.CommonImages.SaveIcon)
    btnCancel.ImageOptions.Image = AlreLor.WinForms.SkinHelpers.Instance.GetCommonImage16x16(WinForms.SkinHelpers.CommonImages.CloseIcon)

    TextEdit1.Properties.UseSystemPasswordChar = True
    TextEdit1.Properties.NullValuePrompt = "Encrypt the file with this password so nobody can open it"

    LoadData()

  End Sub

  Private Sub LoadData()

    If DashboardOptions Is Nothing Then
      DashboardOptions = New EventLogObserverCommon.EventLogObserverFile.DbFileOptions
    End If

    UcFlags1.FlagsEnum = GetType(EventLogObserverCommon.EventLogObserverFile.DbFileOptions.DbFileOptionsFlags)
    UcFlags1.Value = DashboardOptions.Flags

    TextEdit1.Text = DashboardOptions.Password

  End Sub

  Private Sub SaveData()

    DashboardOptions.Flags = UcFlags1.Value
    DashboardOptions.Password = TextEdit1.Text

  End Sub

  Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click

    SaveData()
    Me.DialogResult = DialogResult.OK
    Me.Close()

  End Sub

  Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
    Me.DialogResult = DialogResult.Cancel
    Me.Close()
  End Sub

End Class
