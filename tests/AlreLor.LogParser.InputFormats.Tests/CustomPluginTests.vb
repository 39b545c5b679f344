Public Class CustomPluginTests

    Private Const CSharpScript As String = "
int i; string[] lines;
public void OpenInput(string from) { lines = System.IO.File.ReadAllLines(from.Trim('\'')); i = -1; }
public int GetFieldCount() { return 2; }
public string GetFieldName(int index) { return index == 0 ? ""Line"" : ""Length""; }
public int GetFieldType(int index) { return index == 0 ? 3 : 1; }
public bool ReadRecord() { return ++i < lines.Length; }
public object GetValue(int index) { return index == 0 ? (object)lines[i] : lines[i].Length; }
public void CloseInput(bool abort) { }
"

    Private Const VBScript As String = "
Dim i As Integer
Dim lines As String()
Public Sub OpenInput(from As String)
    lines = System.IO.File.ReadAllLines(from.Trim(""'""c))
    i = -1
End Sub
Public Function GetFieldCount() As Integer
    Return 2
End Function
Public Function GetFieldName(index As Integer) As String
    Return If(index = 0, ""Line"", ""Length"")
End Function
Public Function GetFieldType(index As Integer) As Integer
    Return If(index = 0, 3, 1)
End Function
Public Function ReadRecord() As Boolean
    i += 1
    Return i < lines.Length
End Function
Public Function GetValue(index As Integer) As Object
    If index = 0 Then Return lines(i)
    Return lines(i).Length
End Function
Public Sub CloseInput(abort As Boolean)
End Sub
"

    Private Shared Sub AssertPluginReads(scriptName As String, script As String)
        ' The trailing line feed makes no third line: ReadAllLines gives "ab" and "cdef", so the
        ' expected lengths are 2 and 4.
        Dim data = WriteFile("data.txt", "ab" & vbLf & "cdef" & vbLf)
        Dim plugin = Path.Combine(Path.GetDirectoryName(data), scriptName)
        IO.File.WriteAllText(plugin, script)
        ' The script's path is quoted inside the options so a folder with spaces stays one value.
        Dim dt = Query(data, $"-i:CustomPlugin -SourceCodeFile:""{plugin}""", "SELECT Line, Length FROM t")
        Assert.Equal(New Object() {"ab", "cdef"}, Column(dt, "Line"))
        ' The lengths come back as Long values (2L, 4L), not as the int the script returns.
        Assert.Equal(New Object() {2L, 4L}, Column(dt, "Length"))
    End Sub

    <Fact>
    Public Sub CSharpPlugin_ReadsRows()
        AssertPluginReads("plugin.cs", CSharpScript)
    End Sub

    <Fact>
    Public Sub VBPlugin_ReadsRows()
        ' Mono's VB compiler front end (vbnc) is the stand-in of the repository unless one is installed.
        Dim stubs = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "vbnc"))
        ' PATH keeps this prefix for the rest of the test process, so later tests also find this
        ' folder first.
        Environment.SetEnvironmentVariable("PATH", stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        AssertPluginReads("plugin.vb", VBScript)
    End Sub
End Class
