' Checks the runtime code evaluators: VBEvalProvider compiling and running a VB snippet, its
' default compiler parameters reused for a C# compile, and QueryRunner expanding inline <% %> code
' in a query. Every test calls SetUpServices first so the shared service providers are set, and
' the two tests that invoke the VB compiler also call UseVbncStandIn, so the PATH lookup finds the
' stubs/vbnc folder before any other entry.
Imports AlreLor.DataSourceClasses
Imports AlreLor.Utilities

Public Class EvalTests

    ''' <summary>
    ''' Mono's VB CodeDom provider runs vbnc; the stand-in in stubs/vbnc is put first on PATH.
    ''' </summary>
    Private Shared Sub UseVbncStandIn()
        Dim stub = Path.Combine(RepoRoot(), "stubs", "vbnc")
        Dim p = Environment.GetEnvironmentVariable("PATH")
        ' The Contains check stops repeated calls from prepending the same folder again, so PATH
        ' gains at most one entry per process however many tests run.
        If Not p.Split(Path.PathSeparator).Contains(stub) Then
            Environment.SetEnvironmentVariable("PATH", stub & Path.PathSeparator & p)
        End If
    End Sub

    <Fact>
    Public Sub VbEvalCompilesAndRunsWithAStringArgument()
        SetUpServices()
        UseVbncStandIn()
        Dim vb As New VBEvalProvider()
        ' The snippet sees the second Eval argument as parameters, so the expected "got -x:1 6" is
        ' "got " plus "-x:1", a space, and 1 + 2 + 3.
        Dim res = vb.Eval("Return ""got "" & parameters & "" "" & {1, 2, 3}.Sum()", "-x:1")
        Assert.Empty(vb.CompilerErrors)
        Assert.Equal("got -x:1 6", res)

        Assert.Null(vb.Eval("Return undefinedName", "a"))
        Dim err = Assert.Single(vb.CompilerErrors.Cast(Of CodeDom.Compiler.CompilerError)())
        Assert.Equal("BC30451", err.ErrorNumber)
        Assert.Equal(1, err.Line)
    End Sub

    <Fact>
    Public Sub CSharpCompilesWithTheDefaultReferences()
        SetUpServices()
        ' The C# source uses LINQ's Sum and System.Data.DataTable, so it compiles only if the
        ' default parameters reference those assemblies; Run returns "t" concatenated with 1 + 2,
        ' which is "t3".
        Dim provider = CodeDom.Compiler.CodeDomProvider.CreateProvider("CSharp", New Dictionary(Of String, String) From {{"CompilerVersion", "v4.0"}})
        Dim cr = provider.CompileAssemblyFromSource(VBEvalProvider.GetDefaultCompilerParameters(),
            "using System.Linq; public class P { public object Run() { return new System.Data.DataTable(""t"").TableName + new[] {1, 2}.Sum(); } }")
        Assert.Empty(cr.Errors)
        Dim o = cr.CompiledAssembly.CreateInstance("P")
        Assert.Equal("t3", o.GetType().GetMethod("Run").Invoke(o, Nothing))
    End Sub

    <Fact>
    Public Sub InlineVbInQueryIsEvaluated()
        SetUpServices()
        UseVbncStandIn()
        Dim runner As New QueryRunner(Nothing)
        ' The block's output, 20 + 22 = 42, replaces the whole <% %> block. The query ends in
        ' CRLF, which Trim removes before the comparison.
        Dim q = runner.PreProcessQuery("SELECT <% Output.Append(20 + 22) %> AS answer" & vbCrLf)
        Assert.False(runner.HasErrors, String.Join(vbLf, runner.Errors))
        Assert.Equal("SELECT 42 AS answer", q.Trim())
    End Sub
End Class
