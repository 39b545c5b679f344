''' <summary>
''' The "Settings..." dialog: a property grid over MyAppSettings.Options, the preference flags and
''' the output-window log option. OK saves them through MyAppSettings; Cancel puts the options
''' back as they were when the dialog opened.
''' </summary>
Public Class frmOptions
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents grdOptions As PropertyGrid
    Friend WithEvents UcFlags1 As AlreLor.WinForms.ucFlags
    Friend WithEvents chkWriteOutputToLogFile As CheckBox
    Friend WithEvents btnOk As Button
    Friend WithEvents btnCancel As Button

    ''' <summary>
    ''' Serialized snapshot of MyAppSettings.Options taken in Load. It stays Nothing when the
    ''' password check fails, and Cancel then has nothing to restore.
    ''' </summary>
    Private m_OptionsOnOpen As String = Nothing

    Public Sub New()
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        Dim pgOptions As New TabPage("Options")
        Dim pgPreferences As New TabPage("Preferences")
        ' The grid is bound to the live MyAppSettings.Options object in Load, so every edit
        ' changes the settings immediately. That is why the snapshot is needed.
        grdOptions = New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False}
        UcFlags1 = New AlreLor.WinForms.ucFlags With {.Dock = DockStyle.Fill}
        chkWriteOutputToLogFile = New CheckBox With {.Dock = DockStyle.Bottom, .Text = "Write the output window to a log file when the application closes", .Height = 28}
        pgOptions.Controls.Add(grdOptions)
        pgPreferences.Controls.Add(UcFlags1)
        pgPreferences.Controls.Add(chkWriteOutputToLogFile)
        tabs.TabPages.AddRange({pgOptions, pgPreferences})

        btnOk = New Button With {.Text = "OK", .Width = 90, .AutoSize = True}
        btnCancel = New Button With {.Text = "Cancel", .Width = 90, .AutoSize = True}
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(6)}
        ' With RightToLeft flow, the first control added sits rightmost, so Cancel is at the far
        ' right and OK is to its left.
        pnlButtons.Controls.AddRange({btnCancel, btnOk})

        Me.Controls.Add(tabs)
        Me.Controls.Add(pnlButtons)
        Me.Text = "Settings"
        Me.ClientSize = New Size(620, 520)
        Me.StartPosition = FormStartPosition.CenterParent
        ' Enter clicks OK and Esc clicks Cancel, so their Click handlers run just as they do for a
        ' mouse click.
        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False
    End Sub

    Private Sub frmOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A settings password, when one was set, has to be given before anything is shown.
        If MyAppSettings.IsSettingsDialogPasswordProtected Then
            Dim pwd = AlreLor.WinForms.InputBox.ShowPasswordBox("Please enter the settings password", Me.Text)
            If Not MyAppSettings.CheckSettingsPassword(pwd) Then
                GlobalAppProperties.MessageBoxes.ShowWarning("Wrong settings password.", "")
                DialogResult = DialogResult.Cancel
                ' Close is queued with BeginInvoke, so it runs only after this Load handler has
                ' returned.
                BeginInvoke(New Action(AddressOf Close))
                Return
            End If
        End If

        ' The snapshot is taken before the grid is bound, so it holds the values from before any
        ' edit.
        m_OptionsOnOpen = AlreLor.Utilities.SerializationHelpers.DumpObject(MyAppSettings.Options)
        grdOptions.SelectedObject = MyAppSettings.Options
        UcFlags1.FlagsEnum = GetType(MyAppSettings.PreferencesEnum)
        UcFlags1.Value = MyAppSettings.Preferences
        chkWriteOutputToLogFile.Checked = MyAppSettings.WriteOutputWindowToLogFile
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Try
            ' Options need no copying here because the grid has already changed them. Only the
            ' preferences and the log flag are written back before saving.
            MyAppSettings.Preferences = UcFlags1.Value
            MyAppSettings.WriteOutputWindowToLogFile = chkWriteOutputToLogFile.Checked
            MyAppSettings.SaveApplicationDefaults()
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ' If saving throws, the dialog stays open, but the preferences and log flag already
            ' assigned above remain changed in memory.
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Restores the grid's live edits from the snapshot.
        If m_OptionsOnOpen IsNot Nothing Then
            AlreLor.Utilities.SerializationHelpers.SetObject(MyAppSettings.Options, m_OptionsOnOpen)
        End If
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class
