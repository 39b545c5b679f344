' Shows the file-sharing wizard and the email client for files, and builds connection strings
' through a data connection dialog. Both sharing paths are overload chains: a single file becomes
' an array, and an array becomes either a wizard delegate list or the full email call with
' recipient lists. Each chain ends in one method that shows the UI and then, if asked, deletes the
' shared files in a Finally block. The four connection-string functions differ only in which data
' sources they register before showing the dialog.
Imports System.IO
Imports AlreLor.WinForms.ConnectionDialog
Imports AlreLor.CommonServiceProviders

Public Class CommonUiDialogs
    ''' <summary>
    ''' Shows the wizard modally over the given files and returns its dialog result. The dialog is
    ''' disposed before the Finally block runs, so any file deletion happens only after the wizard
    ''' has closed.
    ''' </summary>
    Public Shared Function ShowFileSharingWizard(filesExportDelegates As List(Of frmFileSharingWizard.FileExportDelegate), Optional bDeleteFilesAfterShareing As Boolean = False) As DialogResult
        Try
            Using dlg As New frmFileSharingWizard
                dlg.Files = filesExportDelegates
                Return HelpersUI.ShowDialog(dlg)
            End Using
        Finally
            If bDeleteFilesAfterShareing Then
                For Each i In filesExportDelegates
                    Try
                        If File.Exists(i.FilePath) Then
                            File.Delete(i.FilePath)
                        End If
                    Catch ex As Exception
                        If Debugger.IsAttached Then
                            Throw New Exception("Error while deleting shared files", ex)
                        End If
                    End Try
                Next
            End If
        End Try
    End Function

    Public Shared Function ShowFileSharingWizard(files As String(), Optional bDeleteFilesAfterShareing As Boolean = False) As DialogResult
        Dim filesExportDelegates = New List(Of frmFileSharingWizard.FileExportDelegate)
        For Each i In files
            ' The paths already name finished files, so each entry gets an export action that does
            ' nothing.
            filesExportDelegates.Add(New frmFileSharingWizard.FileExportDelegate With {.FilePath = i, .ExportDelegate = Sub(f As String)
                                                                                                                End Sub})
        Next
        Return ShowFileSharingWizard(filesExportDelegates, bDeleteFilesAfterShareing)
    End Function

    Public Shared Function ShowFileSharingWizard(file As String, Optional bDeleteFilesAfterShareing As Boolean = False) As DialogResult
        ' Wraps the single path in a one-element array and passes it to the array overload.
        Return ShowFileSharingWizard({file}, bDeleteFilesAfterShareing)
    End Function

    ''' <summary>
    ''' Fills an email from the arguments and hands it to the email client. Recipient and attachment
    ''' arrays may be Nothing or empty, and in that case they are simply skipped.
    ''' </summary>
    Public Shared Sub ShowEmailClient(files As String(),
                                       subject As String, body As String, toEmails As String(), ccEmails As String(), bccEmails As String(), Optional bDeleteFilesAfterShareing As Boolean = False)
        ' A new client is created from the factory on every call.
        Dim client As Mail.IEmailClient = New Mail.EmailClientFactory().CreateEmailClient()
        Dim Email As New Mail.Email
        Email.Subject = subject
        ' A null or empty body is never passed on. The client always receives at least one space.
        Email.Body = If(String.IsNullOrEmpty(body), " ", body)
        If toEmails?.Length > 0 Then
            For Each i In toEmails
                Email.To.Add(i)
            Next
        End If
        If ccEmails?.Length > 0 Then
            For Each i In ccEmails
                Email.CC.Add(i)
            Next
        End If
        If bccEmails?.Length > 0 Then
            For Each i In bccEmails
                Email.BCC.Add(i)
            Next
        End If
        If files?.Length > 0 Then
            For Each i In files
                Email.AddAttachmet(i)
            Next
        End If
        Try
            Call client.ShowEmailClient(Email)
        Finally
            Call WorkingIndicator.Current.StopAnimation
            If bDeleteFilesAfterShareing Then
                ' Deletion reuses the attachment array and follows the same swallow-or-throw rule
                ' as the wizard.
                For Each i In files
                    Try
                        If File.Exists(i) Then
                            File.Delete(i)
                        End If
                    Catch ex As Exception
                        If Debugger.IsAttached Then
                            Throw New Exception("Error while deleting shared files", ex)
                        End If
                    End Try
                Next
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Footer text that the single-file and multi-file overloads append after two line breaks. It
    ''' is built on each read from the current application name.
    ''' </summary>
    Private Shared ReadOnly Property EmailSignature As String
        Get
            Return "NOTE: I am using a software named " & GlobalProperties.AppContext.ApplicationName & " to create this document! For more information about this great tool go to https://www.product-site.example"
        End Get
    End Property

    Public Shared Sub ShowEmailClient(subject As String, body As String)
        ' Passes no attachments and no signature. With four arguments, the call resolves to the
        ' overload that takes a file array.
        ShowEmailClient(New String() {}, subject, body, False)
    End Sub

    Public Shared Sub ShowEmailClient(files As String(), subject As String, body As String, Optional bDeleteFilesAfterShareing As Boolean = False)
        ShowEmailClient(files, subject, body, Nothing, Nothing, Nothing, bDeleteFilesAfterShareing)
    End Sub

    Public Shared Sub ShowEmailClient(file As String, subject As String, body As String, Optional bDeleteFilesAfterShareing As Boolean = False)
        ' Appends the signature to the caller's body. The array-based overloads do not add it.
        ShowEmailClient({file}, subject, body & vbNewLine & vbNewLine & EmailSignature, bDeleteFilesAfterShareing)
    End Sub

    Public Shared Sub ShowEmailClient(file As String, Optional bDeleteFilesAfterShareing As Boolean = False)
        ' For C:\docs\report.pdf, the subject becomes "Sending: report.pdf" and the body names
        ' report.pdf before the signature.
        ShowEmailClient(
            {file},
            "Sending: " & Path.GetFileName(file),
            "Please view the attachment. I'm sending you a copy of " & Path.GetFileName(file) & vbNewLine & vbNewLine & EmailSignature, Nothing, Nothing, Nothing, bDeleteFilesAfterShareing)
    End Sub

    Public Shared Sub ShowEmailClient(files As String(), Optional bDeleteFilesAfterShareing As Boolean = False)
        ' Uses only file names, without folders. For {"C:\a\x.pdf", "D:\y.txt"}, this gives
        ' "x.pdf, y.txt", which is used in both the subject and the body.
        Dim filesStr = String.Join(", ", files.Select(Function(ByVal f As String) Path.GetFileName(f)))
        ShowEmailClient(
            files,
            "Sending files: " & filesStr,
            "Please view attachments. I'm sending you a copy of: " & filesStr & vbNewLine & vbNewLine & EmailSignature, Nothing, Nothing, Nothing, bDeleteFilesAfterShareing)
    End Sub

    ''' <summary>
    ''' Offers the two SQL Server sources. The given string pre-fills the dialog, and the edited
    ''' string comes back only on OK. Any other result returns Nothing.
    ''' </summary>
    Public Shared Function ShowConnectionStringDialogMsSql(Optional ConnectionString As String = "") As String
        Dim dlg As New DataConnectionDialog
        dlg.DataSources.Add(DataSource.SqlDataSource)
        dlg.DataSources.Add(DataSource.SqlFileDataSource)
        dlg.ConnectionString = ConnectionString
        If DataConnectionDialog.Show(dlg, Form.ActiveForm) = DialogResult.OK Then
            Return dlg.ConnectionString
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function ShowConnectionStringDialogOleDb(Optional ConnectionString As String = "") As String
        Dim dlg As New DataConnectionDialog
        ' A custom "<other>" source whose only provider is OLE DB, so the dialog offers just that
        ' provider.
        Dim ds As New DataSource("<other>", "OLEDB Data Provider")
        ds.Providers.Add(DataProvider.OleDBDataProvider)

        dlg.DataSources.Add(ds)
        dlg.ConnectionString = ConnectionString
        If DataConnectionDialog.Show(dlg, Form.ActiveForm) = DialogResult.OK Then
            Return dlg.ConnectionString
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Combines the SQL Server sources with the same custom OLE DB source as the OLE DB-only
    ''' function.
    ''' </summary>
    Public Shared Function ShowConnectionStringDialogMsSqlAndOleDb(Optional ConnectionString As String = "") As String
        Dim dlg As New DataConnectionDialog
        dlg.DataSources.Add(DataSource.SqlDataSource)
        dlg.DataSources.Add(DataSource.SqlFileDataSource)
        Dim ds As New DataSource("<other>", "OLEDB Data Provider")
        ds.Providers.Add(DataProvider.OleDBDataProvider)

        dlg.DataSources.Add(ds)
        dlg.ConnectionString = ConnectionString
        If DataConnectionDialog.Show(dlg, Form.ActiveForm) = DialogResult.OK Then
            Return dlg.ConnectionString
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Registers every built-in source this class uses, plus the custom OLE DB source. It returns
    ''' Nothing on any result other than OK.
    ''' </summary>
    Public Shared Function ShowConnectionStringDialogAllAvailbleProviders(Optional ConnectionString As String = "") As String
        Dim dlg As New DataConnectionDialog
        dlg.DataSources.Add(DataSource.SqlDataSource)
        dlg.DataSources.Add(DataSource.SqlFileDataSource)
        dlg.DataSources.Add(DataSource.OracleDataSource)
        dlg.DataSources.Add(DataSource.AccessDataSource)
        dlg.DataSources.Add(DataSource.OdbcDataSource)

        Dim ds As New DataSource("<other>", "OLEDB Data Provider")
        ds.Providers.Add(DataProvider.OleDBDataProvider)

        dlg.DataSources.Add(ds)
        dlg.ConnectionString = ConnectionString
        If DataConnectionDialog.Show(dlg, Form.ActiveForm) = DialogResult.OK Then
            Return dlg.ConnectionString
        Else
            Return Nothing
        End If
    End Function

End Class
