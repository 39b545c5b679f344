' Tests for query text processing: QueryRunner splitting a script into batches and combining their
' tables, include-file expansion in TextHelpers, SplitQuery's separators and property comments,
' ProcessTableOperation's set operations, and PreProcessQuery's defines and constants.
' NumbersDataSource lets QueryRunner run without a database by turning "SELECT 1, 2" into a
' one-column table of those numbers and recording the command in Output.
Imports AlreLor.DataSourceClasses
Imports AlreLor.DataSourceClasses.QueryHelpers
Imports AlreLor.TextUtils

''' <summary>
''' Answers "SELECT 1, 2, ..." with one column "n" holding those numbers.
''' </summary>
Public Class NumbersDataSource
    Inherits DataSourceBase

    Public Overrides Function GetData(Command As String) As Object
        ' Output is cleared on every call, so after a run it holds only the last command's text,
        ' which is why the test looks for "ran SELECT 7".
        Output.Length = 0
        Output.Append("ran " & Command.Trim())
        Dim t As New DataTable("numbers")
        t.Columns.Add("n", GetType(Integer))
        ' The text after SELECT is split on commas and each piece is converted with CInt, which
        ' accepts the surrounding spaces. Any text that is not a number makes CInt throw.
        For Each v In Command.Trim().Substring("SELECT".Length).Split(","c)
            t.Rows.Add(CInt(v))
        Next
        Dim ds As New DataSet()
        ds.Tables.Add(t)
        Return ds
    End Function
End Class

Public Class TextAndQueryTests

    <Fact>
    Public Sub QueryRunnerCombinesBatches()
        SetUpServices()
        Dim runner As New QueryRunner(New NumbersDataSource())
        ' UNION joins the first two selects into one table and drops the duplicate 2, giving 1, 2,
        ' 3. GO then starts a second table holding only 7.
        Dim ds = runner.RunQuery(String.Join(vbCrLf, {"SELECT 1, 2", "UNION", "SELECT 2, 3", "GO", "SELECT 7"}))
        Assert.False(runner.HasErrors, String.Join(vbLf, runner.Errors))
        Assert.Equal(2, ds.Tables.Count)
        Assert.Equal({1, 2, 3}, Values(ds.Tables(0)))
        Assert.Equal({7}, Values(ds.Tables(1)))
        Assert.Contains("ran SELECT 7", runner.Output.ToString())
    End Sub

    <Fact>
    Public Sub IncludeFileIsExpandedInLfText()
        Dim dir = NewTempFolder()
        Dim inc = Path.Combine(dir, "inc.sql")
        ' The includes nest two levels deep: the outer text includes inc.sql, which in turn
        ' includes inner.sql, and all of them use LF line ends.
        File.WriteAllText(inc, "SELECT 2" & vbLf & "-- INCLUDE FILE: " & Path.Combine(dir, "inner.sql") & vbLf)
        File.WriteAllText(Path.Combine(dir, "inner.sql"), "SELECT 3")
        ' The INCLUDE line is not the first one and the text uses LF line ends.
        Dim result = TextHelpers.ProcessImportText("SELECT 1" & vbLf & "-- INCLUDE FILE: " & inc & vbLf & "SELECT 4", "--")
        ' Lines starting with "--" are dropped before the comparison, so only the SELECT lines and
        ' their order are checked.
        Dim lines = result.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) Not l.StartsWith("--")).ToArray()
        Assert.Equal({"SELECT 1", "SELECT 2", "SELECT 3", "SELECT 4"}, lines)
    End Sub

    <Fact>
    Public Sub MissingOrCircularIncludeFileLeavesAnErrorComment()
        ' A missing file produces an error comment naming the path instead of an exception.
        Dim result = TextHelpers.ProcessImportText("-- INCLUDE FILE: /no/such/file.sql", "--")
        Assert.Contains("-- ERROR: importing external content '/no/such/file.sql'", result)
        ' A file that includes itself ends in an error comment, not in endless recursion.
        Dim self = Path.Combine(NewTempFolder(), "self.sql")
        File.WriteAllText(self, "SELECT 1" & vbLf & "-- INCLUDE FILE: " & self & vbLf)
        Assert.Contains("Circular import", TextHelpers.ProcessImportText("-- INCLUDE FILE: " & self, "--"))
    End Sub

    <Fact>
    Public Sub SplitQueryOnSeparatorsAndProperties()
        ' BATCH PROPERTIES set before the first batch also reach the second batch, as the checks
        ' on splits 0 and 1 show. LPL PROPS and TABLE NAME are read for the batch they precede.
        Dim q = String.Join(vbCrLf, {
            "-- BATCH PROPERTIES: -b:2",
            "SELECT 1 AS a",
            "GO",
            "-- LPL PROPS: -x:1",
            "-- TABLE NAME: Second",
            "SELECT 2 AS a",
            "merge -- second into first",
            "SELECT 3 AS a",
            "GO -- UNION_ALL",
            "SELECT 4 AS a",
            "EXCEPT",
            "SELECT 5 AS a"})
        Dim splits = SplitQuery(q)
        ' Each split carries the separator before it, and the first split gets GO. "GO --
        ' UNION_ALL" counts as UNION_ALL, so the comment after GO names the operation; "merge" and
        ' "EXCEPT" give MERGE and EXCEPT.
        Assert.Equal(5, splits.Count)
        Assert.Equal({QuerySplittersEnum.GO, QuerySplittersEnum.GO, QuerySplittersEnum.MERGE, QuerySplittersEnum.UNION_ALL, QuerySplittersEnum.EXCEPT},
                     splits.Select(Function(s) s.OperationType).ToArray())
        Assert.Contains("SELECT 2 AS a", splits(1).Query)
        Assert.Equal("Second", splits(1).TableName)
        Assert.Equal("1", splits(1).QueryProperies("x"))
        Assert.Equal("2", splits(0).BatchProperies("b"))
        Assert.Equal("2", splits(1).BatchProperies("b"))
        ' A separator's comment stays on a line of its own.
        Assert.Contains(Environment.NewLine & "SELECT 3 AS a", splits(2).Query)
        Assert.Equal("SELECT 5 AS a", splits(4).Query)
    End Sub

    ''' <summary>
    ''' The table is placed in a throwaway DataSet before it is returned, so it has a DataSet as
    ''' query results do.
    ''' </summary>
    Private Shared Function Table(col As String, ParamArray values As Integer()) As DataTable
        Dim t As New DataTable("t")
        t.Columns.Add(col, GetType(Integer))
        For Each v In values
            t.Rows.Add(v)
        Next
        Dim ds As New DataSet()
        ds.Tables.Add(t)
        Return t
    End Function

    Private Shared Function Values(t As DataTable) As Integer()
        ' Values are sorted, so the assertions ignore row order.
        Return t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).OrderBy(Function(x) x).ToArray()
    End Function

    <Fact>
    Public Sub TableOperationsCombineResults()
        ' With left 1,2,2,3 and right 2,3,4: MERGE and UNION_ALL keep all seven rows, and UNION
        ' keeps the distinct values 1 to 4. INTERSECT keeps the distinct common values 2 and 3.
        ' EXCEPT removes every left value found on the right, leaving 1, while EXCEPTALL removes
        ' one left row per right match, leaving 1 and one 2.
        Assert.Equal({1, 2, 2, 2, 3, 3, 4}, Values(ProcessTableOperation(Table("a", 1, 2, 2, 3), Table("a", 2, 3, 4), QuerySplittersEnum.MERGE)))
        Assert.Equal({1, 2, 3, 4}, Values(ProcessTableOperation(Table("a", 1, 2, 2, 3), Table("a", 2, 3, 4), QuerySplittersEnum.UNION)))
        Assert.Equal({1, 2, 2, 2, 3, 3, 4}, Values(ProcessTableOperation(Table("a", 1, 2, 2, 3), Table("a", 2, 3, 4), QuerySplittersEnum.UNION_ALL)))
        Assert.Equal({2, 3}, Values(ProcessTableOperation(Table("a", 1, 2, 2, 3), Table("a", 2, 3, 4), QuerySplittersEnum.INTERSECT)))
        ' With right side 2,2,3,4, INTERSECT_ALL keeps each common value as often as it appears on
        ' both sides: two 2s and one 3.
        Assert.Equal({2, 2, 3}, Values(ProcessTableOperation(Table("a", 1, 2, 2, 3), Table("a", 2, 2, 3, 4), QuerySplittersEnum.INTERSECT_ALL)))
        Assert.Equal({1}, Values(ProcessTableOperation(Table("a", 1, 2, 2, 3), Table("a", 2, 3, 4), QuerySplittersEnum.EXCEPT)))
        Assert.Equal({1, 2}, Values(ProcessTableOperation(Table("a", 1, 2, 2, 3), Table("a", 2, 3, 4), QuerySplittersEnum.EXCEPTALL)))

        ' APPENT_TO_FIRST_ROW adds the right table's columns to the left rows, so the one left row
        ' stays and gets the first right value, 5, in column b.
        Dim wide = ProcessTableOperation(Table("a", 1), Table("b", 5, 6), QuerySplittersEnum.APPENT_TO_FIRST_ROW)
        Assert.Equal(1, wide.Rows.Count)
        Assert.Equal(5, CInt(wide.Rows(0)("b")))
    End Sub

    <Fact>
    Public Sub PreProcessQueryRunsDefinesAndConstants()
        SetUpServices()
        Dim runner As New QueryRunner(Nothing)
        runner.Constants("Tbl") = "Events"
        ' "-- define: Lim 5" creates a name used as #Lim#, next to the Constants entry used as
        ' #Tbl#, and both are replaced in the query text.
        Dim q = runner.PreProcessQuery("-- define: Lim 5" & vbCrLf & "SELECT * FROM #Tbl# LIMIT #Lim#" & vbCrLf)
        Assert.Contains("SELECT * FROM Events LIMIT 5", q)
    End Sub
End Class
