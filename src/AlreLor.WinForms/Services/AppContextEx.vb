' Supplies Windows Forms versions of two services. The first returns user credentials, either from
' a process-wide cache keyed by a string or by prompting with a login dialog. The second reports a
' saved file: it writes an HTML line with action links to an optional output window, then raises
' an alert notification through the service provider registry. The credential cache is shared by
' all provider instances. The last user name confirmed in the dialog is kept per instance and
' prefilled on the next prompt.
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security
Imports System.Windows.Forms
Imports AlreLor.ApplicationBuildingBlocksVB.BusinessLogic
Imports AlreLor.CommonServiceProviders
Imports AlreLor.CommonServiceProviders.RunningApplication
Imports AlreLor.Services.UI
Imports UserAndPasswordModel = AlreLor.Services.UI.IUserAndPasswordProvider.UserAndPasswordModel
Imports AlreLor.ServiceProviders
Imports AlreLor.Services.Logging
Imports AlreLor.Utilities
Imports AlreLor.Extensions
Imports AlreLor.WinForms.Documents.General
Imports AlreLor.WinForms.Services

Namespace Services

    ''' <summary>
    ''' Windows Forms implementation of role for application user and password providing via <see cref="IUserAndPasswordProvider"/> service provider.
    ''' </summary>
    ''' <seealso cref="IUserAndPasswordProvider"/>
    Public Class UserAndPasswordProvider
        Implements IUserAndPasswordProvider

        Private m_LastUserName As String = $"{Environment.UserDomainName}\{Environment.UserName}"

        ''' <summary>
        ''' The dictionary is shared, so credentials stored through one instance are visible to
        ''' every instance. Being concurrent, it lets threads store and read entries without extra
        ''' locking.
        ''' </summary>
        Private Shared m_CredentialsCache As New ConcurrentDictionary(Of String, UserAndPasswordModel)

        Public Sub StoreCredentials(KeyVaultKey As String, creds As UserAndPasswordModel) Implements IUserAndPasswordProvider.StoreCredentials
            ' A Nothing model is ignored, so the cache never holds a null entry. A null key would
            ' make the dictionary throw ArgumentNullException.
            If creds IsNot Nothing Then
                ' If the key already exists, the update delegate ignores the old entry and
                ' replaces it with the new model.
                m_CredentialsCache.AddOrUpdate(KeyVaultKey, creds, Function(x, y)
                                                                       Return creds
                                                                   End Function)
            End If
        End Sub

        Public Function GeteCredentials(Optional KeyVaultKey As String = Nothing) As UserAndPasswordModel Implements IUserAndPasswordProvider.GeteCredentials
            Dim cred As UserAndPasswordModel = Nothing

            ' The cache is consulted only for a non-blank key. A blank key, or one not yet stored,
            ' falls through to the login dialog.
            If Not String.IsNullOrWhiteSpace(KeyVaultKey) AndAlso m_CredentialsCache.TryGetValue(KeyVaultKey, cred) Then
                Return cred
            Else
                Using frm As New LoginForm With {
                    .UserName = m_LastUserName
                }

                ' The owner is the active form, which is Nothing when no form of this application
                ' has focus. On cancel, cred stays Nothing and the caller receives Nothing. A
                ' confirmed dialog's result is returned but not added to the cache.
                If frm.ShowDialog(Form.ActiveForm) = DialogResult.OK Then
                    m_LastUserName = frm.UserName
                    ' The ToSecureString extension turns the typed password into a SecureString
                    ' before it goes into the model.
                    cred = New UserAndPasswordModel(frm.UserName, frm.Password.ToSecureString)
                End If
                End Using

                Return cred
            End If
        End Function
    End Class

    ''' <summary>
    ''' Implements reporting of successfully saved files. Uses HTML format for output. Output (document) must be opened using <see cref="DocFrmEx.OpenHtmlDocument"/> method.
    ''' </summary>
    ''' <seealso cref="IReportFileSaved"/>
    ''' <seealso cref="DocFrmEx.OpenHtmlDocument"/>
    Public Class ReportFileSavedToOutputWiondowService
        Implements IReportFileSaved


        Private outputWindow As ucOutputWindow

        Public Sub New(outputWindow As ucOutputWindow)
            Me.outputWindow = outputWindow
        End Sub

        ''' <summary>
        ''' The href is the HTML-encoded path prefixed with wincontextmenu: (the output window decodes
        ''' it), and the visible text is the path HTML-encoded.
        ''' </summary>
        Public Shared Function FormatFileUrlHandler(fileOrFolderPath As String) As String
            Return $"<a href='wincontextmenu:{System.Net.WebUtility.HtmlEncode(fileOrFolderPath)}' title='Click to open Windows Explorer context menu'>{StringHelpers.HtmlEncode(fileOrFolderPath)}</a>"
        End Function

        Public Sub ReportFileSaved(fname As String) Implements IReportFileSaved.ReportFileSaved
            Try

                Dim encName = System.Net.WebUtility.HtmlEncode(fname)
                ' Each action link puts the HTML-encoded path after its own scheme prefix, so one
                ' saved file yields a path link plus four action links on a single line.
                Dim fileUrl = $"<br />The file {FormatFileUrlHandler(fname)} was saved successfully [<a href='start:{encName}' title='Open: click to open file with default application'>open</a> | <a href='sendattachment:{encName}' title='E-mail: click to attach the file to email message in your default mail client'>e-mail</a> | <a href='share:{encName}' title='Share: click to open the Sharing Wizard'>share</a> | <a href='showinfolder:{encName}' title='Open file location: click to open file location in Windows Explorer'>open file location</a>]<br />"

                outputWindow?.AppendHtmlLine(fileUrl)

                Dim html = $"The file {Path.GetFileName(fname)} was saved successfully. Click here for more options"

                ' The title uses the extension upper-cased without its dot. For example,
                ' report.pdf gives "Your PDF file Is saved". Clicking the alert passes the raw
                ' path, prefixed with pathmenu:, to HelpersUI.HandleHyperLink.
                ServiceProviders.Instance.GetProvider(Of IAlertNotfications).ShowAlertInformation($"Your {Path.GetExtension(fname).ToUpper().Trim("."c)} file Is saved",
                                                                                                  html,
                                                                                                  GlobalImages.GetImage32x32("folder"), 5,
                                                                                                  Sub() HelpersUI.HandleHyperLink("pathmenu:" & fname))
            Catch ex As Exception
                ' Any failure in reporting is swallowed, so the caller's save flow continues. Only
                ' with a debugger attached is the exception handed to HandleDebugException.
                If Debugger.IsAttached Then
                    ExceptionHandler.HandleDebugException(ex)
                End If
            End Try
        End Sub

    End Class

End Namespace
