' Runs a SQL command text against SQL Server and returns the result as a DataSet, with spatial
' columns flattened into plain numeric columns. Connections are kept in a shared dictionary keyed
' by connection id and connection string, so every instance with the same pair reuses one
' SqlConnection, which stays open after first use. Server info messages on these connections go to
' the debug log or an error dialog. The spatial types rely on native libraries, which
' LoadNativeAssemblies loads from an x64 or x86 subfolder of the application directory;
' m_loadExternalLibs runs that load at most once, on its first Value access.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports AlreLor.Extensions
Imports AlreLor.Utilities
Imports Microsoft.SqlServer.Types
Imports System.Runtime.InteropServices

Namespace DataSourceClasses
    Public Class SqlServerDataSource : Inherits DataSourceBase
        ''' <summary>
        ''' Win32 LoadLibrary returns IntPtr.Zero when the library cannot be loaded, and
        ''' LoadNativeAssembly turns that into an exception.
        ''' </summary>
        Private Declare Auto Function LoadLibrary Lib "kernel32.dll" (libname As String) As IntPtr

        ''' <summary>
        ''' Forms part of the cache key. The parameterless constructor keeps -100, so all such
        ''' instances share connections by connection string alone.
        ''' </summary>
        Private m_connectionid As Integer = -100
        ''' <summary>
        ''' Shared across all instances. Keys have the form id_connectionstring, and the factory
        ''' below builds a new connection for a key not yet present.
        ''' </summary>
        Private Shared m_DbConnections As New LockingConcurrentDictionary(Of String, SqlConnection)(
            Function(x As String)
                ' Strips the id prefix up to the first underscore. An Integer's text never
                ' contains one, so key "5_Server=a;Database=b" yields "Server=a;Database=b" even
                ' when the connection string itself has underscores.
                Dim connstring = x.Substring(x.IndexOf("_") + 1)
                ' With FireInfoMessageEventOnUserErrors set, errors of severity 16 or lower are
                ' raised as InfoMessage events instead of exceptions, so the handler below
                ' receives them.
                Dim conn = New SqlConnection(connstring) With {
                    .FireInfoMessageEventOnUserErrors = True
                    }
                AddHandler conn.InfoMessage,
                    Sub(s As Object, e As SqlInfoMessageEventArgs)
                        For i As Integer = 0 To e.Errors.Count - 1
                            Dim ignoredNumbers As Integer() = {0, 5701}
                            Dim message As String = "SQL Server message: " & e.Errors(i).Message &
                                vbLf & "Line number: " & e.Errors(i).LineNumber.ToString() &
                                vbLf & "Procedure: " & e.Errors(i).Procedure &
                                vbLf & "Error number: " & e.Errors(i).Number.ToString() &
                                vbLf & "State: " & e.Errors(i).State.ToString() &
                                vbLf & "Class: " & e.Errors(i).Class.ToString() &
                                vbLf & "Server: " & e.Errors(i).Server
                            ' Numbers below 17 and the listed numbers go to the debug log with
                            ' only server and message, other messages of a class below 17 with
                            ' full details. All others are shown to the user with full details.
                            If e.Errors(i).Number < 17 OrElse MiscExtensions.IsIn(e.Errors(i).Number, ignoredNumbers) Then
                                CommonServiceProviders.Logger.Debug(String.Format("SQL Server message from '{0}': ", e.Errors(i).Server) & e.Errors(i).Message, Nothing)
                            ElseIf e.Errors(i).Class < 17 Then
                                CommonServiceProviders.Logger.Debug(message, Nothing)
                            Else
                                CommonServiceProviders.MessageBox.ShowError(message, "")
                            End If
                        Next
                    End Sub
                Return conn
            End Function)

        Public Shared m_loadExternalLibs As New Lazy(Of Boolean)(
            Function()
                ' Loads from the application base directory. Failures are swallowed unless a
                ' debugger is attached, and Value becomes True either way.
                LoadNativeAssemblies(AppDomain.CurrentDomain.BaseDirectory)
                Return True
            End Function)

        <Description("Database connection string. Ex: Server=myServerAddress;Database=myDataBase;User Id=myUsername;Password=myPassword;")>
        Public Property DbConnectionString() As String = ""

        <Description("Command execution timeout in seconds")>
        <DefaultValue(300)>
        Public Property CommandTimeout() As Integer = 300

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(connectionid As Integer)
            m_connectionid = connectionid
        End Sub

        Public Shared Sub LoadNativeAssemblies(rootApplicationPath As String)
            Try

                ' IntPtr is 8 bytes in a 64-bit process and 4 in a 32-bit one, which selects the
                ' x64 or x86 folder.
                Dim is64 As Boolean = IntPtr.Size > 4
                Dim binaryPath As String = If(is64, Path.Combine(rootApplicationPath, "x64\"), Path.Combine(rootApplicationPath, "x86\"))

                ' If this first load throws, the second library is not attempted.
                LoadNativeAssembly(binaryPath, "msvcr120.dll")
                LoadNativeAssembly(binaryPath, "SqlServerSpatial140.dll")
            Catch ex As Exception
                ' Outside a debugger the exception is discarded, so callers get no sign that
                ' loading failed.
                If Debugger.IsAttached Then Throw
            End Try
        End Sub

        Private Shared Sub LoadNativeAssembly(nativeBinaryPath As String, assemblyName As String)
            Dim ptr = LoadLibrary(Path.Combine(nativeBinaryPath, assemblyName))
            If ptr = IntPtr.Zero Then
                Throw New Exception(String.Format("Error loading {0} (ErrorCode: {1})", assemblyName, Marshal.GetLastWin32Error()))
            End If
        End Sub

        Public Overrides Function GetData(Command As String) As Object
            ' Resets Output to empty before each query.
            Output.Length = 0
            Dim targetConnStr = DbConnectionString

            ' The same id and connection string return the same cached connection; for example, id
            ' 5 with "Server=a" uses key "5_Server=a".
            Dim dbConn = m_DbConnections.GetOrAdd(m_connectionid.ToString & "_" & targetConnStr)


            Dim cmd = dbConn.CreateCommand

            cmd.CommandText = Command
            cmd.CommandTimeout = CommandTimeout
            Dim da As DbDataAdapter
            Dim ds As DataSet

            Try
                ' Cached connections stay open between calls, so only a closed one is opened
                ' again. Open errors reach the caller unchanged.
                If dbConn.State = ConnectionState.Closed Then
                    dbConn.Open()
                End If
            Catch DbEx As SqlException
                Throw
            End Try

            da = New SqlDataAdapter(cmd)
            ds = New DataSet

            ' Fill can add several tables when the command returns several result sets.
            da.Fill(ds)

            If ds IsNot Nothing Then
                For Each tbl As DataTable In ds.Tables
                    ' Ordinals are collected before any column is added. New columns go to the
                    ' end, so these ordinals stay valid.
                    Dim geoColumnOrdinals = New List(Of Integer)
                    Dim geoColumnOrdinals2 = New List(Of Integer)
                    For Each dc As DataColumn In tbl.Columns
                        ' Geography columns get Latitude and Longitude companions, and geometry
                        ' columns get STX and STY companions. For example, a SqlGeography column
                        ' named Loc gains Loc.Latitude and Loc.Longitude of type Double.
                        If dc.DataType Is GetType(SqlGeography) Then geoColumnOrdinals.Add(dc.Ordinal)
                        If dc.DataType Is GetType(SqlGeometry) Then geoColumnOrdinals2.Add(dc.Ordinal)
                    Next

                    If geoColumnOrdinals.Count > 0 Then
                        ' BeginLoadData suspends notifications, index maintenance and constraints
                        ' while the new columns are filled.
                        tbl.BeginLoadData()
                        For Each geoColumnOrdinal In geoColumnOrdinals
                            tbl.Columns.Add(tbl.Columns(geoColumnOrdinal).ColumnName & ".Latitude", GetType(Double))
                            tbl.Columns.Add(tbl.Columns(geoColumnOrdinal).ColumnName & ".Longitude", GetType(Double))
                        Next

                        For Each geoColumnOrdinal In geoColumnOrdinals
                            With tbl.Columns(geoColumnOrdinal)
                                Dim latColumn = .ColumnName & ".Latitude"
                                Dim lonColumn = .ColumnName & ".Longitude"
                                For Each r As DataRow In tbl.Rows
                                    Dim geo As SqlGeography = r(geoColumnOrdinal)
                                    ' geo?.IsNull is Nothing when geo is Nothing, so the If is
                                    ' false. Null and Nothing values therefore leave the new cells
                                    ' empty.
                                    If geo?.IsNull = False Then
                                        r(latColumn) = geo.Lat.Value
                                        r(lonColumn) = geo.Long.Value
                                    End If
                                Next
                            End With
                        Next

                        tbl.EndLoadData()
                    End If

                    If geoColumnOrdinals2.Count > 0 Then
                        tbl.BeginLoadData()
                        For Each geoColumnOrdinal In geoColumnOrdinals2
                            tbl.Columns.Add(tbl.Columns(geoColumnOrdinal).ColumnName & ".STX", GetType(Double))
                            tbl.Columns.Add(tbl.Columns(geoColumnOrdinal).ColumnName & ".STY", GetType(Double))
                        Next

                        For Each geoColumnOrdinal In geoColumnOrdinals2
                            With tbl.Columns(geoColumnOrdinal)
                                ' Despite the variable names, these hold the X and Y coordinate
                                ' column names.
                                Dim latColumn = .ColumnName & ".STX"
                                Dim lonColumn = .ColumnName & ".STY"
                                For Each r As DataRow In tbl.Rows
                                    Dim geo As SqlGeometry = r(geoColumnOrdinal)
                                    If geo?.IsNull = False Then
                                        ' STX and STY are the point's X and Y; for example,
                                        ' POINT(3 4) puts 3 in Loc.STX and 4 in Loc.STY.
                                        r(latColumn) = geo.STX.Value
                                        r(lonColumn) = geo.STY.Value
                                    End If
                                Next
                            End With
                        Next
                    End If

                    tbl.EndLoadData()
                Next
            End If

            ' The original spatial columns remain in each table next to the added numeric ones.
            Return ds
        End Function
    End Class
End Namespace
