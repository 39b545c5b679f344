Imports System.Data.SQLite
Imports AlreLor.PortableLogParser.Common

''' <summary>
''' Runs queries on connections that get the parsing module when they open, as the program's start does.
''' </summary>
Public Module Db
    Private ReadOnly Registered As Boolean = Register()

    Private Function Register() As Boolean
        AddHandler SQLiteConnection.Changed, Sub(sender, e)
                                                 If e.EventType = SQLiteConnectionEventType.Opened Then CType(sender, SQLiteConnection).CreateModule(New ParsingModule())
                                             End Sub
        Return True
    End Function

    ''' <summary>Creates the table t over the input and returns the rows of the select.</summary>
    Public Function Query(from As String, options As String, Optional selectSql As String = "SELECT * FROM t") As DataTable
        Dim sql = $"CREATE VIRTUAL TABLE t USING ParsingModule('{from.Replace("'", "''")}', '{options.Replace("'", "''")}'); {selectSql}"
        Dim dt As New DataTable
        Using cnn As New SQLiteConnection("Data Source=:memory:;Version=3;"), da As New SQLiteDataAdapter(sql, cnn)
            cnn.Open()
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>Writes a file in a new temporary folder and returns its path.</summary>
    Public Function WriteFile(name As String, text As String) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "lpt" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file = Path.Combine(dir, name)
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    Public Function Column(dt As DataTable, name As String) As Object()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(name)).ToArray()
    End Function
End Module
