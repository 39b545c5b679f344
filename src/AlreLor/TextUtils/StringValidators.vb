Imports System.IO


Namespace TextUtils
Public Class StringValidators

    Public Shared Function IsValidPath(path As String, Optional ByVal bAllowWildCards As Boolean = False) As Boolean
        Try
            Dim bIsValid As Boolean = False

            If bAllowWildCards Then
                bIsValid = CommonRegularExpressions.FilePathWithWildCardsMatchRegEx.IsMatch(path)
            Else
                bIsValid = CommonRegularExpressions.FilePathMatchRegEx.IsMatch(path)
            End If
            Return bIsValid
        Catch ex As Exception
            if Debugger.IsAttached Then Throw
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Determines if path is a full path to image
    ''' </summary>
    Public Shared Function IsImageFullPath(path As String) As Boolean
        If IsValidPath(path) Then
            Dim imageExtensionsList As String() = {".png", ".jpg", ".gif", ".jpeg", ".bmp", ".tiff"}
            Dim ext As String = IO.Path.GetExtension(path)
            Return imageExtensionsList.Contains(ext.ToLower)
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Quick validator for entering URL's in settings.  Set at use can define anything as a url but it would be validated before adding to the list.
    ''' If developer needs to check for some specific type of URL (like if file available on ones server) they still have to check explicitly....
    ''' </summary>
    Public Shared Function IsValidUrl(urlString As String) As Boolean
        Dim address As Uri = Nothing
        Return Uri.TryCreate(urlString, UriKind.Absolute, address) AndAlso (address.Scheme = Uri.UriSchemeHttp OrElse address.Scheme = Uri.UriSchemeHttps OrElse address.Scheme = Uri.UriSchemeFtp OrElse address.Scheme = Uri.UriSchemeMailto)
    End Function

    Public Shared Function IsValidXML(s As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(s) Then Return False

            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.LoadXml(s)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Shared Function IsValidJSON(s As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(s) Then Return False
            s = s.Trim()
            If (s.StartsWith("{") AndAlso s.EndsWith("}")) _
                OrElse (s.StartsWith("[") AndAlso s.EndsWith("]")) Then
                Dim obj = Newtonsoft.Json.Linq.JToken.Parse(s)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
End Class
End Namespace
