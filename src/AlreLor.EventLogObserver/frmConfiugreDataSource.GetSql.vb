' Turns the data-source dialog's settings into an SQLite SELECT string. GetSql assembles the
' clauses in order, using ColumnOf to map property names to column names through _classInfo and
' QuoteSqlName to bracket them. The filter string is parsed into a DevExpress criteria tree that
' CriteriaToSql walks recursively, with SqlLiteral writing constant values inline as SQL text. Any
' criteria node it can't map raises NotSupportedException, which passes out of GetSql.
Imports System.Globalization
Imports System.Text
Imports DevExpress.Data.Filtering

Partial Class frmConfiugreDataSource

    ''' <summary>
    ''' Builds the SELECT over the "logs" table from the dialog: DISTINCT, the checked columns (or
    ''' all of them), the filter editor's criteria as a WHERE clause (property names mapped to
    ''' their columns through the class info built in SetDatasourceFilter), the sort column and
    ''' direction, and the limit and offset.
    ''' </summary>
    Private Function GetSql() As String
        Dim sb As New StringBuilder("SELECT ")
        If chkDistinct.Checked Then sb.Append("DISTINCT ")

        ' Checked items as their display strings, in list order.
        Dim cols = lstColumns.CheckedItems.Cast(Of Object)().Select(Function(c) c.ToString()).ToList()
        ' "*" is used when the all-columns box is checked, when nothing is checked, or when every
        ' item is checked; with 5 items all checked the result is the same as with none.
        If chkAllAvailibleColumns.Checked OrElse cols.Count = 0 OrElse cols.Count = lstColumns.Items.Count Then
            sb.Append("*")
        Else
            ' Each checked name is mapped to its column through ColumnOf and then bracket-quoted.
            sb.Append(String.Join(", ", cols.Select(Function(c) QuoteSqlName(ColumnOf(c)))))
        End If
        sb.AppendLine()
        ' The class info's table name is preferred; QueryOptions only supplies it when there is no
        ' class info or it has no name.
        sb.Append("FROM ").AppendLine(QuoteSqlName(If(_classInfo?.TableName, QueryOptions?.TableName)))

        Dim filter As String = FilterEditorControl1.FilterString
        If Not String.IsNullOrWhiteSpace(filter) Then
            ' The filter text is parsed back into a criteria tree; an unsupported node throws
            ' NotSupportedException out of GetSql.
            sb.Append("WHERE ").AppendLine(CriteriaToSql(CriteriaOperator.Parse(filter)))
        End If

        ' The entry at index 0 never adds an ORDER BY. Any direction value other than "Descending"
        ' gives ASC.
        If ddlOrderBy.SelectedIndex > 0 Then
            Dim desc = String.Equals(CStr(ddlDesceding.EditValue), "Descending", StringComparison.OrdinalIgnoreCase)
            sb.Append("ORDER BY ").Append(QuoteSqlName(ColumnOf(ddlOrderBy.EditValue.ToString()))).AppendLine(If(desc, " DESC", " ASC"))
        End If

        ' Nothing or empty text counts as 0; CInt throws on text that isn't a number.
        Dim limit As Integer = If(txtLimit.EditValue Is Nothing OrElse CStr(txtLimit.EditValue) = "", 0, CInt(txtLimit.EditValue))
        Dim offset As Integer = If(txtOffset.EditValue Is Nothing OrElse CStr(txtOffset.EditValue) = "", 0, CInt(txtOffset.EditValue))
        ' With limit 0 and offset 20 this writes "LIMIT -1" then "OFFSET 20"; with limit 50 and
        ' offset 0 only "LIMIT 50".
        If limit > 0 OrElse offset > 0 Then
            ' SQLite takes an OFFSET only after a LIMIT; -1 means no limit.
            sb.AppendLine($"LIMIT {If(limit > 0, limit, -1)}")
            If offset > 0 Then sb.AppendLine($"OFFSET {offset}")
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Uses the member's mapping field when the class info knows the property, otherwise the name
    ''' unchanged, also when there is no class info.
    ''' </summary>
    Private Function ColumnOf(propertyName As String) As String
        Return If(_classInfo?.FindMember(propertyName)?.MappingField, propertyName)
    End Function

    ''' <summary>
    ''' Doubling "]" keeps the name inside the brackets, so a]b becomes [a]]b].
    ''' </summary>
    Private Shared Function QuoteSqlName(name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Values are written inline. Nothing and DBNull give NULL, booleans 1 or 0, and dates text to
    ''' whole seconds with fractions dropped. Quoted kinds double their single quotes, so O'Brien
    ''' becomes 'O''Brien'. Other values use the invariant culture, so 1.5 stays 1.5.
    ''' </summary>
    Private Shared Function SqlLiteral(value As Object) As String
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return "NULL"
        If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
        If TypeOf value Is Date Then Return "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        If TypeOf value Is String OrElse TypeOf value Is Char OrElse TypeOf value Is Guid OrElse TypeOf value Is TimeSpan Then
            Return "'" & value.ToString().Replace("'", "''") & "'"
        End If
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Writes a filter-editor criteria as an SQLite expression.</summary>
    Private Function CriteriaToSql(op As CriteriaOperator) As String
        ' A Nothing operand becomes 1, which SQLite treats as true.
        If op Is Nothing Then Return "1"

        If TypeOf op Is OperandProperty Then Return QuoteSqlName(ColumnOf(DirectCast(op, OperandProperty).PropertyName))
        If TypeOf op Is OperandValue Then Return SqlLiteral(DirectCast(op, OperandValue).Value)

        ' And joins with AND; every other group type joins with OR, so And(a, b) becomes ([a] AND
        ' [b]).
        If TypeOf op Is GroupOperator Then
            Dim g = DirectCast(op, GroupOperator)
            Dim joiner = If(g.OperatorType = GroupOperatorType.And, " AND ", " OR ")
            Return "(" & String.Join(joiner, g.Operands.Select(Function(o) CriteriaToSql(o))) & ")"
        End If

        ' Every result is parenthesized, so the tree's nesting fixes precedence. Operator types
        ' not listed fall through to the exception at the end.
        If TypeOf op Is BinaryOperator Then
            Dim b = DirectCast(op, BinaryOperator)
            Dim l = CriteriaToSql(b.LeftOperand), r = CriteriaToSql(b.RightOperand)
            Select Case b.OperatorType
                Case BinaryOperatorType.Equal : Return $"({l} = {r})"
                Case BinaryOperatorType.NotEqual : Return $"({l} <> {r})"
                Case BinaryOperatorType.Greater : Return $"({l} > {r})"
                Case BinaryOperatorType.Less : Return $"({l} < {r})"
                Case BinaryOperatorType.GreaterOrEqual : Return $"({l} >= {r})"
                Case BinaryOperatorType.LessOrEqual : Return $"({l} <= {r})"
                Case BinaryOperatorType.Like : Return $"({l} LIKE {r})"
                Case BinaryOperatorType.Plus : Return $"({l} + {r})"
                Case BinaryOperatorType.Minus : Return $"({l} - {r})"
                Case BinaryOperatorType.Multiply : Return $"({l} * {r})"
                Case BinaryOperatorType.Divide : Return $"({l} / {r})"
                Case BinaryOperatorType.Modulo : Return $"({l} % {r})"
                Case BinaryOperatorType.BitwiseAnd : Return $"({l} & {r})"
                Case BinaryOperatorType.BitwiseOr : Return $"({l} | {r})"
            End Select
        End If

        If TypeOf op Is UnaryOperator Then
            Dim u = DirectCast(op, UnaryOperator)
            Dim o = CriteriaToSql(u.Operand)
            Select Case u.OperatorType
                Case UnaryOperatorType.IsNull : Return $"({o} IS NULL)"
                Case UnaryOperatorType.Not : Return $"(NOT {o})"
                Case UnaryOperatorType.Minus : Return $"(-{o})"
                ' Unary plus returns the operand unchanged.
                Case UnaryOperatorType.Plus : Return o
                Case UnaryOperatorType.BitwiseNot : Return $"(~{o})"
            End Select
        End If

        If TypeOf op Is InOperator Then
            Dim i = DirectCast(op, InOperator)
            ' For example, Level In (1, 2) becomes ([Level] IN (1, 2)).
            Return $"({CriteriaToSql(i.LeftOperand)} IN ({String.Join(", ", i.Operands.Select(Function(o) CriteriaToSql(o)))}))"
        End If

        If TypeOf op Is BetweenOperator Then
            Dim bt = DirectCast(op, BetweenOperator)
            Return $"({CriteriaToSql(bt.TestExpression)} BETWEEN {CriteriaToSql(bt.BeginExpression)} AND {CriteriaToSql(bt.EndExpression)})"
        End If

        If TypeOf op Is FunctionOperator Then
            Dim f = DirectCast(op, FunctionOperator)
            ' All operands are converted before the function type is checked.
            Dim a = f.Operands.Select(Function(o) CriteriaToSql(o)).ToList()
            Select Case f.OperatorType
                ' StartsWith compares the prefix of the same length, so StartsWith(Source, 'Sec')
                ' becomes (substr([Source], 1, length('Sec')) = 'Sec'). EndsWith uses a negative
                ' start, which substr counts from the end. IsNull with two arguments becomes
                ' coalesce.
                Case FunctionOperatorType.Contains : Return $"(instr({a(0)}, {a(1)}) > 0)"
                Case FunctionOperatorType.StartsWith : Return $"(substr({a(0)}, 1, length({a(1)})) = {a(1)})"
                Case FunctionOperatorType.EndsWith : Return $"(substr({a(0)}, -length({a(1)})) = {a(1)})"
                Case FunctionOperatorType.IsNullOrEmpty : Return $"(coalesce({a(0)}, '') = '')"
                Case FunctionOperatorType.IsNull : Return If(a.Count = 1, $"({a(0)} IS NULL)", $"coalesce({a(0)}, {a(1)})")
                Case FunctionOperatorType.Upper : Return $"upper({a(0)})"
                Case FunctionOperatorType.Lower : Return $"lower({a(0)})"
                Case FunctionOperatorType.Len : Return $"length({a(0)})"
                Case FunctionOperatorType.Trim : Return $"trim({a(0)})"
                Case FunctionOperatorType.Abs : Return $"abs({a(0)})"
                Case FunctionOperatorType.Concat : Return "(" & String.Join(" || ", a) & ")"
            End Select
        End If

        ' Reached by any node type not handled above, and by operator or function types the cases
        ' above don't list.
        Throw New NotSupportedException($"The filter '{op}' can't be written as SQL.")
    End Function

End Class
