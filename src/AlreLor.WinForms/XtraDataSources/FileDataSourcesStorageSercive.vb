' Stores SQL data connections for the DevExpress data-access wizard as encrypted files, one per
' connection, in a "DataSources" folder under the user's documents folder. Saving wraps the
' connection in a SqlDataSource, serializes it to XML, encrypts the text with QuickEncrypt and
' writes it to a file named after the connection. Loading reverses those steps and returns the
' SqlDataSource's Connection; a file that decrypts but will not parse or load is deleted. Most
' errors are logged only under a debugger and then swallowed, while the instance SaveConnection
' rethrows.
Imports System.Xml.Linq
Imports DevExpress.DataAccess.Sql
Imports DevExpress.DataAccess.Wizard.Model
Imports DevExpress.DataAccess.Wizard.Services
Imports AlreLor
Imports AlreLor.Extensions

Namespace XtraDataSources
Public Class FileDataSourcesStorageSercive
    Implements IConnectionStorageService

    ''' <summary>
    ''' Every stored file uses this extension; lookups, saves and the directory scan all depend on
    ''' it.
    ''' </summary>
    Public Const c_fileextensionEncrypted = ".dtasrccfgllenc"

    Shared m_GlobalDbConnectionStorageLocation As String = Nothing
    ''' <summary>
    ''' The path is recomputed, and its folder is created, on every access; when UserDocsFolder is
    ''' empty, the last stored value (Nothing at first) is returned unchanged.
    ''' </summary>
    Shared ReadOnly Property GlobalDbConnectionStorageLocation As String
        Get

            If Not String.IsNullOrEmpty(GlobalProperties.AppContext.UserDocsFolder) Then
                m_GlobalDbConnectionStorageLocation = IO.Path.Combine(GlobalProperties.AppContext.UserDocsFolder, "DataSources")

                Try
                    Helpers.CreateFolderRecursive(m_GlobalDbConnectionStorageLocation)
                Catch ex As Exception
                    ' Under a debugger the folder error propagates; otherwise the location becomes
                    ' Nothing and callers treat storage as unavailable.
                    If Debugger.IsAttached Then Throw
                    m_GlobalDbConnectionStorageLocation = Nothing
                End Try
            End If

            Return m_GlobalDbConnectionStorageLocation
        End Get
    End Property

    ''' <summary>
    ''' Returns False when no storage folder can be resolved, including when the property getter
    ''' throws under a debugger.
    ''' </summary>
    ReadOnly Property CanSaveConnection As Boolean Implements IConnectionStorageService.CanSaveConnection
        Get
            Try
                If String.IsNullOrEmpty(GlobalDbConnectionStorageLocation) Then Return False
                Return True
            Catch ex As Exception
                If Debugger.IsAttached Then GlobalProperties.Logger.Debug(ex)
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The extension of fname is replaced, so a path with any extension works; the connection name
    ''' is the file name without its extension.
    ''' </summary>
    Public Shared Function GetConnectionFromFile(fname As String) As SqlDataConnection
        Dim connectionName As String = IO.Path.GetFileNameWithoutExtension(fname)

        Dim connectinString As String = Nothing
        Try
            connectinString = IO.File.ReadAllText(IO.Path.ChangeExtension(fname, c_fileextensionEncrypted))
            connectinString = Cryptography.Symmetric.QuickDecrypt(connectinString)
            If Debugger.IsAttached Then GlobalProperties.Logger.Debug("Data source configuration read from " & fname)
        Catch ex As Exception
            ' A read or decrypt failure only leaves the text Nothing, so the method returns
            ' Nothing and the file is kept.
            If Debugger.IsAttached Then GlobalProperties.Logger.Debug(ex)
        End Try

        If Not String.IsNullOrEmpty(connectinString) Then
            Try
                ' SaveToXml output has the data source element as the document's first node, which
                ' is what LoadFromXml receives.
                Dim rootXmlElement = XDocument.Parse(connectinString)
                Dim dsconfig = New SqlDataSource() With {.ConnectionName = connectionName}
                dsconfig.Name = connectionName
                dsconfig.LoadFromXml(rootXmlElement.FirstNode)
                Dim connection = dsconfig.Connection
                Return connection
            Catch ex As Exception
                If Debugger.IsAttached Then GlobalProperties.Logger.Debug(ex)
                Try
                    ' A file that decrypts but fails to parse or load is removed, so later scans
                    ' stop finding it.
                    If IO.File.Exists(IO.Path.ChangeExtension(fname, c_fileextensionEncrypted)) Then
                        IO.File.Delete(IO.Path.ChangeExtension(fname, c_fileextensionEncrypted))
                    End If
                Catch exRemove As Exception
                    If Debugger.IsAttached Then GlobalProperties.Logger.Debug(exRemove)
                End Try
            End Try
        End If

        Return Nothing
    End Function

    Private Function GetConnection(connectionName As String) As SqlDataConnection
        ' Invalid file-name characters become spaces, so "a/b" maps to "a b" plus the extension;
        ' Path.Combine throws when the storage location is Nothing, and Contains catches that.
        Return GetConnectionFromFile(IO.Path.Combine(GlobalDbConnectionStorageLocation, StringExtensions.ReplaceAll(connectionName, IO.Path.GetInvalidFileNameChars, " ")) & c_fileextensionEncrypted)
    End Function

    Public Function Contains(connectionName As String) As Boolean Implements IConnectionStorageService.Contains
        Try
            If GetConnection(connectionName) IsNot Nothing Then Return True

        Catch ex As Exception
            If Debugger.IsAttached Then GlobalProperties.Logger.Debug(ex)
        End Try

        Return False
    End Function

    Public Function GetConnections() As IEnumerable(Of SqlDataConnection) Implements IConnectionStorageService.GetConnections
        Dim connections = New List(Of SqlDataConnection)

        Try
            If String.IsNullOrEmpty(GlobalDbConnectionStorageLocation) Then
                Return connections
            End If
            ' Names taken from file names are already sanitized, and sanitizing again leaves them
            ' unchanged, so GetConnection maps each name back to the same file.
            For Each item In IO.Directory.GetFiles(GlobalDbConnectionStorageLocation, "*" & FileDataSourcesStorageSercive.c_fileextensionEncrypted)
                Dim connectionName As String = IO.Path.GetFileNameWithoutExtension(item)

                Dim connection = GetConnection(connectionName)
                ' Files that cannot be read or loaded are skipped rather than failing the whole
                ' list.
                If connection Is Nothing Then Continue For
                connection.Name = connectionName
                connection.StoreConnectionNameOnly = True
                connections.Add(connection)
            Next

            ' Sorted by name with String.CompareTo, which is culture-sensitive.
            connections.Sort(Function(a, b) a.Name.CompareTo(b.Name))
        Catch ex As Exception
            ' Without a debugger, whatever connections were added before the error are returned,
            ' possibly unsorted.
            If Debugger.IsAttached Then Throw
        End Try

        Return connections
    End Function

    ''' <summary>
    ''' This shared overload keeps credentials, takes its name from connection.Name, writes to the
    ''' given path with the extension changed and does not catch errors; a connection that is not a
    ''' SqlDataConnection fails the DirectCast.
    ''' </summary>
    Public Shared Sub SaveConnection(fname As String, connection As IDataConnection)

        Dim connectionParameters = DirectCast(connection, SqlDataConnection).CreateDataConnectionParameters()
        Dim dsconfig = New SqlDataSource(connection.Name, connectionParameters)
        Dim connectionString As String = dsconfig.SaveToXml().ToString()
        connectionString = Cryptography.Symmetric.QuickEncrypt(connectionString)

        fname = IO.Path.ChangeExtension(fname, c_fileextensionEncrypted)
        IO.File.WriteAllText(fname, connectionString)
    End Sub

    Public Sub SaveConnection(connectionName As String, connection As IDataConnection, saveCredentials As Boolean) Implements IConnectionStorageService.SaveConnection
        Try
            Dim connectionParameters = DirectCast(connection, SqlDataConnection).CreateDataConnectionParameters()
            If Not saveCredentials Then
                ' The password is left out of the stored connection string.
                Dim builder As New Data.Common.DbConnectionStringBuilder() With {.ConnectionString = DirectCast(connection, SqlDataConnection).ConnectionString}
                ' Only the "Password" and "Pwd" keys are removed; the builder matches keys
                ' case-insensitively, and removing an absent key does nothing.
                builder.Remove("Password")
                builder.Remove("Pwd")
                connectionParameters = New DevExpress.DataAccess.ConnectionParameters.CustomStringConnectionParameters(builder.ConnectionString)
            End If
            Dim dsconfig = New SqlDataSource(connectionName, connectionParameters)
            Dim connectionString As String = dsconfig.SaveToXml().ToString()
            connectionString = Cryptography.Symmetric.QuickEncrypt(connectionString)
            ' Names that differ only in invalid characters map to the same file, so the later save
            ' overwrites the earlier one.
            Dim fname As String = StringExtensions.ReplaceAll(connectionName, IO.Path.GetInvalidFileNameChars, " ")
            fname = fname & c_fileextensionEncrypted
            IO.File.WriteAllText(IO.Path.Combine(GlobalDbConnectionStorageLocation, fname), connectionString)
        Catch ex As Exception
            ' Failures are logged only under a debugger and then passed on to the caller.
            If Debugger.IsAttached Then GlobalProperties.Logger.Debug(ex)
            Throw
        End Try
    End Sub

End Class
End Namespace
