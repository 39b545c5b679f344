' Compares DataTable rows through string keys built by RowKey. The UNION forms and
' APPENT_TO_FIRST_ROW change t1 in place and return it. INTERSECT and EXCEPT count t2's keys, walk
' t1 once, and import the kept rows into an empty clone of t1.
Imports System.Globalization

Namespace DataSourceClasses
    ''' <summary>
    ''' The SQL set operations between the results of two batches. Rows are compared on the columns
    ''' of t1 that t2 also has (by name). UNION and UNION ALL add t2's rows (and missing columns) to
    ''' t1; INTERSECT and EXCEPT give a new table with t1's columns, the ALL forms keeping duplicates
    ''' as often as SQL does; APPENT_TO_FIRST_ROW adds t2's columns to t1 and fills t1's first row
    ''' from t2's first row.
    ''' </summary>
    Friend Module TableSetOperations

        Friend Function Apply(t1 As DataTable, t2 As DataTable, oper As QueryHelpers.QuerySplittersEnum) As DataTable
            Select Case oper
                Case QueryHelpers.QuerySplittersEnum.UNION_ALL
                    ' Merge changes t1 itself, adding t2's rows and any column t1 lacks.
                    t1.Merge(t2, False, MissingSchemaAction.Add)
                    Return t1
                Case QueryHelpers.QuerySplittersEnum.UNION
                    t1.Merge(t2, False, MissingSchemaAction.Add)
                    Dim allCols = t1.Columns.Cast(Of DataColumn).ToArray()
                    Dim seen As New HashSet(Of String)
                    ' The loop runs over a copy of the rows, so rows can be removed from t1 while
                    ' looping. The first row with each full-row key stays and later equal rows are
                    ' removed.
                    For Each r In t1.Rows.Cast(Of DataRow).ToList()
                        If Not seen.Add(RowKey(r, allCols)) Then t1.Rows.Remove(r)
                    Next
                    Return t1
                Case QueryHelpers.QuerySplittersEnum.APPENT_TO_FIRST_ROW
                    Return AppendToFirstRow(t1, t2)
            End Select

            ' Only columns present in both tables take part in the comparison. With no shared
            ' column, every row gets the same key.
            Dim keyCols1 = t1.Columns.Cast(Of DataColumn).Where(Function(c) t2.Columns.Contains(c.ColumnName)).ToArray()
            Dim keyCols2 = keyCols1.Select(Function(c) t2.Columns(c.ColumnName)).ToArray()
            Dim counts As New Dictionary(Of String, Integer)
            For Each r As DataRow In t2.Rows
                Dim k = RowKey(r, keyCols2)
                counts(k) = If(counts.ContainsKey(k), counts(k), 0) + 1
            Next

            Dim result = t1.Clone()
            Dim taken As New HashSet(Of String)
            Dim isAll = oper = QueryHelpers.QuerySplittersEnum.INTERSECT_ALL OrElse oper = QueryHelpers.QuerySplittersEnum.EXCEPT_ALL
            Dim isIntersect = oper = QueryHelpers.QuerySplittersEnum.INTERSECT OrElse oper = QueryHelpers.QuerySplittersEnum.INTERSECT_ALL
            For Each r As DataRow In t1.Rows
                Dim k = RowKey(r, keyCols1)
                Dim n As Integer = 0
                counts.TryGetValue(k, n)
                Dim keep As Boolean
                If isAll Then
                    keep = If(isIntersect, n > 0, n = 0)
                    ' Each t1 row uses up one matching t2 row. With a key 3 times in t1 and twice
                    ' in t2, INTERSECT ALL keeps the first two and EXCEPT ALL keeps the third.
                    If n > 0 Then counts(k) = n - 1
                Else
                    ' The distinct forms also drop later t1 rows that are equal on all of t1's
                    ' columns, not only on the shared ones.
                    keep = If(isIntersect, n > 0, n = 0) AndAlso taken.Add(RowKey(r, t1.Columns.Cast(Of DataColumn).ToArray()))
                End If
                If keep Then result.ImportRow(r)
            Next
            Return result
        End Function

        Private Function AppendToFirstRow(t1 As DataTable, t2 As DataTable) As DataTable
            Dim map As New List(Of KeyValuePair(Of DataColumn, DataColumn))
            For Each c As DataColumn In t2.Columns
                Dim name = c.ColumnName
                Dim i = 1
                ' A clashing name gets a number from 2 upward: if t1 has Id and Id2, t2's Id
                ' becomes Id3.
                While t1.Columns.Contains(name)
                    i += 1
                    name = c.ColumnName & i.ToString(CultureInfo.InvariantCulture)
                End While
                map.Add(New KeyValuePair(Of DataColumn, DataColumn)(c, t1.Columns.Add(name, c.DataType)))
            Next
            ' Columns are added even when t2 has no rows. An empty t1 gets a blank row to receive
            ' the values.
            If t2.Rows.Count = 0 Then Return t1
            If t1.Rows.Count = 0 Then t1.Rows.Add(t1.NewRow())
            For Each kv In map
                t1.Rows(0)(kv.Value) = t2.Rows(0)(kv.Key)
            Next
            Return t1
        End Function

        Private Function RowKey(r As DataRow, cols As DataColumn()) As String
            Return String.Join(ChrW(31), cols.Select(Function(c)
                                                         Dim v = r(c)
                                                         ' Values are formatted with the invariant culture,
                                                         ' so keys don't vary with the current culture.
                                                         ' DBNull gets its own marker character.
                                                         Return If(Convert.IsDBNull(v), ChrW(30).ToString(), Convert.ToString(v, CultureInfo.InvariantCulture))
                                                     End Function))
        End Function
    End Module
End Namespace
