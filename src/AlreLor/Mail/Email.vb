Imports System.IO
Imports System.Text

Namespace Global.AlreLor.WinForms.Mail

    ''' <summary>
    ''' An e-mail message handed to the user's mail client: recipients, subject, body and the paths
    ''' of the files to attach.
    ''' </summary>
    Public Class Email
        Public Property Subject As String
        Public Property Body As String
        Public ReadOnly Property [To] As New List(Of String)
        Public ReadOnly Property CC As New List(Of String)
        Public ReadOnly Property BCC As New List(Of String)
        Public ReadOnly Property Attachments As New List(Of String)

        ''' <summary>
        ''' Addresses may be separated by a comma or a semicolon; blank entries are skipped.
        ''' </summary>
        Public Sub AddTo(emails As String)
            AddAddresses([To], emails)
        End Sub

        Public Sub AddCC(emails As String)
            AddAddresses(CC, emails)
        End Sub

        Public Sub AddBCC(emails As String)
            AddAddresses(BCC, emails)
        End Sub

        Public Sub AddAttachmet(filePath As String)
            If Not String.IsNullOrWhiteSpace(filePath) Then Attachments.Add(filePath)
        End Sub

        Private Shared Sub AddAddresses(list As List(Of String), emails As String)
            If String.IsNullOrWhiteSpace(emails) Then Return
            For Each address In emails.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                If Not String.IsNullOrWhiteSpace(address) Then list.Add(address.Trim())
            Next
        End Sub

        ''' <summary>
        ''' The message as an unsent MIME draft (.eml): a text body and each attachment in base64.
        ''' </summary>
        Public Function ToMime() As String
            Dim sb As New StringBuilder()
            Dim boundary As String = "----=_Part_" & Guid.NewGuid().ToString("N")
            If [To].Count > 0 Then sb.Append("To: ").Append(String.Join(", ", [To])).Append(vbCrLf)
            If CC.Count > 0 Then sb.Append("Cc: ").Append(String.Join(", ", CC)).Append(vbCrLf)
            If BCC.Count > 0 Then sb.Append("Bcc: ").Append(String.Join(", ", BCC)).Append(vbCrLf)
            sb.Append("Subject: ").Append(EncodeHeader(If(Subject, ""))).Append(vbCrLf)
            sb.Append("X-Unsent: 1").Append(vbCrLf)
            sb.Append("MIME-Version: 1.0").Append(vbCrLf)
            sb.Append("Content-Type: multipart/mixed; boundary=""").Append(boundary).Append("""").Append(vbCrLf).Append(vbCrLf)
            sb.Append("--").Append(boundary).Append(vbCrLf)
            sb.Append("Content-Type: text/plain; charset=utf-8").Append(vbCrLf)
            sb.Append("Content-Transfer-Encoding: base64").Append(vbCrLf).Append(vbCrLf)
            sb.Append(Convert.ToBase64String(Encoding.UTF8.GetBytes(If(Body, "")), Base64FormattingOptions.InsertLineBreaks)).Append(vbCrLf)
            For Each filePath In Attachments
                Dim name = EncodeHeader(Path.GetFileName(filePath))
                sb.Append("--").Append(boundary).Append(vbCrLf)
                sb.Append("Content-Type: application/octet-stream; name=""").Append(name).Append("""").Append(vbCrLf)
                sb.Append("Content-Transfer-Encoding: base64").Append(vbCrLf)
                sb.Append("Content-Disposition: attachment; filename=""").Append(name).Append("""").Append(vbCrLf).Append(vbCrLf)
                sb.Append(Convert.ToBase64String(File.ReadAllBytes(filePath), Base64FormattingOptions.InsertLineBreaks)).Append(vbCrLf)
            Next
            sb.Append("--").Append(boundary).Append("--").Append(vbCrLf)
            Return sb.ToString()
        End Function

        Private Shared Function EncodeHeader(text As String) As String
            If text.All(Function(c) c >= " "c AndAlso AscW(c) < 127) Then Return text
            Return "=?utf-8?B?" & Convert.ToBase64String(Encoding.UTF8.GetBytes(text)) & "?="
        End Function
    End Class

    ''' <summary>
    ''' Shows a message in the user's mail client, ready to be sent.
    ''' </summary>
    Public Interface IEmailClient
        Sub ShowEmailClient(email As Email)
    End Interface

    ''' <summary>
    ''' Writes the message as an unsent .eml draft in the temp folder and opens it with the
    ''' program registered for .eml files. When no such program can be started the saved draft
    ''' is reported instead.
    ''' </summary>
    Public Class EmlFileEmailClient
        Implements IEmailClient

        Public Property LastMessageFile As String

        Public Sub ShowEmailClient(email As Email) Implements IEmailClient.ShowEmailClient
            Dim fname As String = Path.Combine(Path.GetTempPath(), "Message_" & Date.Now.ToString("yyyyMMdd_HHmmss_fff") & ".eml")
            File.WriteAllText(fname, email.ToMime(), New UTF8Encoding(False))
            LastMessageFile = fname
            Try
                Process.Start(fname)
            Catch ex As Exception
                ServiceProviders.Instance.GetProviderOrNull(Of AlreLor.Services.Logging.IReportFileSaved)()?.ReportFileSaved(fname)
            End Try
        End Sub
    End Class

    Public Class EmailClientFactory
        Public Function CreateEmailClient() As IEmailClient
            Return New EmlFileEmailClient()
        End Function
    End Class

End Namespace
