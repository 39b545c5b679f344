Imports System.Data.SQLite

''' <summary>The SQLite connections opened in the running program, which Main's hook gives the parsing module.</summary>
<Collection("Program")>
Public Class ConnectionTests

    Private ReadOnly P As ProgramWindow

    Public Sub New(program As ProgramWindow)
        P = program
    End Sub

    <Fact>
    Public Sub ShortConnectionsWithUndisposedAdaptersLeaveTheProcessRunning()
        ' As the editor's completion does: an undisposed adapter keeps SQLite's database open after its
        ' connection has closed, and the connection's module must not be left to its finalizer then.
        For i = 1 To 200
            Using cnn As New SQLiteConnection("Data Source=:memory:;Version=3;")
                cnn.Open()
                Dim da As New SQLiteDataAdapter("SELECT name FROM pragma_module_list WHERE name = @name", cnn)
                da.SelectCommand.Parameters.AddWithValue("@name", "ParsingModule")
                Dim dt As New DataTable
                da.Fill(dt)
                Assert.Equal(1, dt.Rows.Count)
            End Using
            If i Mod 20 = 0 Then
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
        Next
    End Sub
End Class
