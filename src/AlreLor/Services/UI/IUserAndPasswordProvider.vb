' Contract that fetches and stores a user name and SecureString password under a key vault key,
' which is optional on fetch, and holds the pair in a read-only model.
Imports System.Security

Namespace Services.UI
Public Interface IUserAndPasswordProvider

    Function GeteCredentials(Optional ByVal KeyVaultKey As String = Nothing) As UserAndPasswordModel

    Sub StoreCredentials(ByVal KeyVaultKey As String, ByVal creds As UserAndPasswordModel)

    Class UserAndPasswordModel
        Private _UserName As String
        Private _Password As SecureString

        ''' <summary>
        ''' The constructor keeps the passed SecureString reference as is, so disposing it elsewhere
        ''' also empties this model's password.
        ''' </summary>
        Public Sub New(ByVal aUserName As String, ByVal aPassword As SecureString)
            _UserName = aUserName
            _Password = aPassword
        End Sub

        Public ReadOnly Property UserName As String
            Get
                Return _UserName
            End Get
        End Property

        Public ReadOnly Property Password As SecureString
            Get
                Return _Password
            End Get
        End Property
    End Class

End Interface
End Namespace
