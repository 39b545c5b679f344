Imports AlreLor.Utilities
Imports System.Text.RegularExpressions
Imports AlreLor.RunningApplication
Imports System.Text

Namespace DataSourceClasses

    ''' <summary>
    ''' Helper class to split queries
    ''' </summary>
    Public Class QueryHelpers

        ''' <summary>
        ''' It is shared: every regex is rebuilt from it on each call, so changing it affects all
        ''' later calls.
        ''' </summary>
        Public Shared Property CommentString As String = "--"

        'Ignoring current comment string now for LPL Parameters
        Private Const LplChars As String = "LPL[\s|_]{0,1}PROPS|QUERY[\s|_]{0,1}PROPERTIES|BATCH[\s|_]{0,1}PROPERTIES|TABLE[\s|_]{0,1}NAME"

        ''' <summary>
        ''' GO must stay the first member, because an unassigned operation variable is 0 and is used
        ''' as GO for a script with no separators.
        ''' </summary>
        Public Enum QuerySplittersEnum
            [GO]
            [MERGE]
            [LPL_UNION]
            [LPL_INTERSECT]
            [LPL_PRODUCT]
            [RELATION_ON_FIRST_COLUMN]
            [RELATION_ON_SAME_COLUMNS]
            [JOIN_ON_FIRST_COLUMN]
            [JOIN_ON_SAME_COLUMNS]
            [UNION]
            [UNION_ALL]
            [INTERSECT]
            [INTERSECT_ALL]
            [EXCEPT]
            [EXCEPT_ALL]
            [APPENT_TO_FIRST_ROW]
            [UNIONALL] = UNION_ALL
            [INTERSECTALL] = INTERSECT_ALL
            [EXCEPTALL] = EXCEPT_ALL

        End Enum


        Public Shared Function SplitQuery(query As String) As List(Of QuerySplits)


            Dim Result As New List(Of QuerySplits)
            Dim co As QuerySplittersEnum
            Dim splitters As String() = [Enum].GetNames(GetType(QuerySplittersEnum))

            Dim lines As String() = Regex.Split(RemoveComments(query, True, True, False, False), "\r\n|\r|\n")

            Dim sb As New StringBuilder

            'LPL or query Properties
            Dim sbProp As New StringBuilder
            Dim BatchPropsSb As New StringBuilder

            'Table Name if found
            Dim TableName = ""

            ' The whole line must be a separator name, optionally followed by a comment, so "GO 5"
            ' or "SELECT 1 GO" never split.
            Dim p As String = "^\s*(?<splitter>" & splitters.Aggregate(Function(a, b) a + "|" + Regex.Escape(b)) & ")\s*" &
                "(?<restofline>" & Regex.Escape(CommentString) & ".*){0,1}$"


            Dim r As New Regex(p, RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.ExplicitCapture Or RegexOptions.CultureInvariant)
            Dim regLpl As New Regex("^\s*" & Regex.Escape(CommentString) & "\s*(?<kwrd>" & LplChars & ")\s*[\:|\=]\s*(?<val>.*)$", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.ExplicitCapture Or RegexOptions.CultureInvariant)

            Dim lnIndex As Integer = 0

            For Each l As String In lines
                ' lnIndex is 1-based and ends on the separator line, so each split records the
                ' line that closed it.
                lnIndex += 1
                'Finding all queries separators
                Dim ms As MatchCollection = r.Matches(l)
                If ms.Count > 0 Then
                    'Add to result
                    If (sb.Length > 0) Then

                        ' A separator with only blank text before it is ignored entirely, and its
                        ' operation is lost, so leading or repeated separators produce no empty
                        ' splits.
                        If Not String.IsNullOrWhiteSpace(sb.ToString.Trim) Then

                            Result.Add(New QuerySplits(sb.ToString, QuerySplittersEnum.GO, sbProp.ToString, BatchPropsSb.ToString, TableName, lnIndex))

                            If Result.Count > 1 Then
                                ' The separator that closed the previous split decides how this
                                ' split combines with it. For "SELECT a", "MERGE", "SELECT b", the
                                ' second split gets MERGE and the first keeps GO.
                                Result(Result.Count - 1).OperationType = co
                            End If

                            TableName = ""

                            sb.Length = 0
                            sbProp.Clear()
                            ' Query properties apply to one split only, while batch properties are
                            ' never cleared and carry into every later split.
                            sbProp.Append(BatchPropsSb)

                            ' The regex ignores case but Enum.Parse here is case-sensitive, hence
                            ' the ToUpper.
                            co = [Enum].Parse(GetType(QuerySplittersEnum), ms(0).Groups("splitter").Value?.ToString.ToUpper)

                            Dim restOfLine As String = ms(0)?.Groups("restofline")?.Value
                            If (Not String.IsNullOrWhiteSpace(restOfLine)) Then
                                'restOfLine starts Operator ?
                                If co = QuerySplittersEnum.GO AndAlso Array.IndexOf(splitters, restOfLine.Substring(CommentString.Length).Trim.ToUpper) >= 0 Then
                                    co = [Enum].Parse(GetType(QuerySplittersEnum), restOfLine.Substring(CommentString.Length).Trim.ToUpper)
                                Else
                                    ' The trailing comment of a separator line becomes the first
                                    ' line of the next split.
                                    sb.AppendLine(restOfLine)
                                End If

                            End If

                        End If
                    End If
                Else

                    Dim matchLpl = regLpl.Matches(l)
                    If matchLpl.Count > 0 Then
                        'LPL PROP found
                        Dim kwrd As String = matchLpl(0).Groups("kwrd").Value.ToString.ToUpper.Replace("_", "").Replace(" ", "")
                        Dim val As String = matchLpl(0).Groups("val").Value.ToString
                        'Add to query as well (For LPL Replacements)
                        sb.AppendLine(l.Trim(ControlChars.Cr, ControlChars.Lf))

                        ' Keywords arrive without spaces or underscores, so "LPL_PROPS", "LPL
                        ' PROPS" and "LplProps" all reach LPLPROPS.
                        Select Case kwrd

                            Case "LPLPROPS", "QUERYPROPERTIES"
                                'LPL =  Advanced settings
                                sbProp.Append(val)
                                ' The trailing space keeps values from successive property lines
                                ' apart, for example "-a" and "-b" give "-a -b ".
                                sbProp.Append(" ")

                            Case "BATCHPROPERTIES"
                                'Batch application Properties
                                BatchPropsSb.Append(val)
                                BatchPropsSb.Append(" ")

                            Case "TABLENAME"
                                ' The last TABLE NAME line before a separator wins; it is reset
                                ' for each split.
                                TableName = val

                        End Select

                    Else
                        'No LPL property on this line
                        sb.AppendLine(l.Trim(ControlChars.Cr, ControlChars.Lf))
                    End If
                End If
            Next

            'make sure last line is added also 
            If (sb.Length > 0) Then
                If Not String.IsNullOrWhiteSpace(sb.ToString.Trim) Then
                    ' The last split is trimmed and takes the operation of the separator before
                    ' it, or GO when there was none.
                    Result.Add(New QuerySplits(sb.ToString.Trim, co, sbProp.ToString, BatchPropsSb.ToString, TableName, lnIndex))
                    TableName = ""
                End If
            End If
            sb.Length = 0

            Return Result

        End Function


        ''' <summary>
        ''' Names are returned in t1's column order; the array is empty when no names are shared.
        ''' </summary>
        Private Shared Function GetSameColumnNames(t1 As DataTable, t2 As DataTable) As String()
            Dim l As New List(Of String)
            For Each c As DataColumn In t1.Columns
                If t2.Columns.IndexOf(c.ColumnName) >= 0 Then l.Add(c.ColumnName)
            Next
            Return l.ToArray()
        End Function


        ''' <summary>
        ''' Performs one of the table operations
        ''' 1- Creates a Dataset RELATION
        ''' 2- Merge to second table to the first table
        ''' 3- Intersect, product or join of both tables
        ''' </summary>
        ''' <param name="t2"></param>
        ''' <param name="oper">
        ''' [RELATION_ON_FIRST_COLUMN]
        ''' [RELATION_ON_SAME_COLUMNS]
        ''' [MERGE]- just merges table 2 to table 1 
        ''' [JOIN_ON_FIRST_COLUMN]
        ''' [JOIN_ON_SAME_COLUMNS]
        ''' </param>
        ''' <remarks>Both tables MUST be in dataset already and the resulting table can be t1 or t2</remarks>
        Public Shared Function ProcessTableOperation(t1 As DataTable, t2 As DataTable,
                                              oper As QueryHelpers.QuerySplittersEnum) As DataTable

            Try

                Select Case oper
                    Case QueryHelpers.QuerySplittersEnum.LPL_UNION, QueryHelpers.QuerySplittersEnum.MERGE

                        ' t2 is merged into t1 in place, and t2's missing columns are added to t1.
                        ' With a primary key, t2 values overwrite matching rows; without one, rows
                        ' are appended.
                        t1.Merge(t2, False, MissingSchemaAction.Add)
                        Return t1

                    Case QueryHelpers.QuerySplittersEnum.LPL_INTERSECT
                        Return DataTableOperations.Intersect(t1, t2)

                    Case QueryHelpers.QuerySplittersEnum.UNION, QueryHelpers.QuerySplittersEnum.UNION_ALL,
                         QueryHelpers.QuerySplittersEnum.INTERSECT, QueryHelpers.QuerySplittersEnum.INTERSECT_ALL,
                         QueryHelpers.QuerySplittersEnum.EXCEPT, QueryHelpers.QuerySplittersEnum.EXCEPT_ALL,
                         QueryHelpers.QuerySplittersEnum.APPENT_TO_FIRST_ROW
                        Return TableSetOperations.Apply(t1, t2, oper)

                    Case QueryHelpers.QuerySplittersEnum.LPL_PRODUCT
                        Return DataTableOperations.Product(t1, t2)

                    Case QueryHelpers.QuerySplittersEnum.JOIN_ON_FIRST_COLUMN

                        ' Both tables need at least one column; otherwise the error is rewrapped
                        ' below.
                        Return DataTableOperations.Join(t1, t2, t1.Columns(0), t2.Columns(0))

                    Case QueryHelpers.QuerySplittersEnum.JOIN_ON_SAME_COLUMNS

                        Dim t1Cols As New List(Of DataColumn)
                        Dim t2Cols As New List(Of DataColumn)

                        For Each c As DataColumn In t1.Columns
                            ' The lookup gives Nothing for a name t2 lacks, so both lists stay
                            ' pairwise aligned.
                            Dim tc2 As DataColumn = t2.Columns(c.ColumnName)
                            If tc2 IsNot Nothing Then
                                t1Cols.Add(c)
                                t2Cols.Add(tc2)
                            End If

                        Next

                        Dim sJoinCols As String() = GetSameColumnNames(t1, t2)
                        Return DataTableOperations.Join(t1, t2, t1Cols.ToArray, t2Cols.ToArray)

                    Case QueryHelpers.QuerySplittersEnum.RELATION_ON_FIRST_COLUMN
                        'Create Relation
                        Dim rel As New DataRelation("", t1.Columns(0), t2.Columns(0), False)
                        t1.DataSet.Relations.Add(rel)
                        Return t1


                    Case QueryHelpers.QuerySplittersEnum.RELATION_ON_SAME_COLUMNS

                        Dim t1Cols As New List(Of DataColumn)
                        Dim t2Cols As New List(Of DataColumn)

                        For Each c As DataColumn In t1.Columns
                            Dim tc2 As DataColumn = t2.Columns(c.ColumnName)
                            If tc2 IsNot Nothing Then
                                t1Cols.Add(c)
                                t2Cols.Add(tc2)
                            End If

                        Next


                        ' When no column names are shared, the arrays are empty and DataRelation
                        ' throws, rewrapped below.
                        Dim r As New DataRelation("", t1Cols.ToArray, t2Cols.ToArray, False)
                        t1.DataSet.Relations.Add(r)

                        Return t1

                    Case Else

                        ' GO and any unlisted value land here and return t1 unchanged, unless a
                        ' debugger is attached.
                        If Diagnostics.Debugger.IsAttached Then Throw New Exception("Unsupported operation " & oper.ToString)
                        Return t1

                End Select

            Catch ex As Exception

                ' The operation name is prefixed and the original exception is kept as the inner
                ' one.
                Throw New Exception("ERROR ON " & EnumDescriptionAttribute.GetEnumDescription(oper) & ": " & ex.Message, ex)

            End Try

        End Function


        ''' <summary>
        ''' REMOVES COMMENTS BUT PRESERVES POSITIONS
        ''' </summary>
        ''' <param name="input"></param>
        ''' <param name="preservePositions">Fill all removed text/comments with whitespaces to preserve positions</param>
        ''' <param name="removeMultilineComments">remove /* */ multilines comments</param>
        ''' <param name="removeSinglelineComments">remove single line comments starting with the comment string</param>
        ''' <param name="removeLiterals">Remove literals</param>
        ''' <returns></returns>
        Public Shared Function RemoveComments(input As String, Optional preservePositions As Boolean = True, Optional removeMultilineComments As Boolean = True, Optional removeSinglelineComments As Boolean = True,
                                              Optional removeLiterals As Boolean = False) As String

            ' It matches one non-line-break character, so replacing each with a space keeps both
            ' length and line breaks.
            Dim anyButLineBreakNoneGreedy = New Regex("[^\r\n]")

            'Line comment up to the line break
            Dim lineComment As String = Regex.Escape(CommentString) & "(.*?)\r?\n"

            '(Single) Line comment of any length, everything except linebreaks
            Dim lineCommentSpecial As String = Regex.Escape(CommentString) & "(.*?)$"

            'Single quoted String
            'many SQL edits work better if the apostrophe within the string are detected
            Dim litStr As String = "('(('')|[^'])*')"

            '[] denotes a system name in MS SQL
            'in MS-SQL the ]-apostrophe within [] includes escaped by another ]-apstrophe
            Dim systemNames As String = "\[((\]\])|[^\]])* \]"

            'double quotes denote a system named in many other SQL variants
            Dim systemNames2 As String = "(\""((\""\"")|[^""])*\"")"

            '/* of any length, nested comments are matched by balancing groups
            Dim blockCommentDotNEt As String = "/\*" & vbCrLf & "                                 (?>" & vbCrLf & "                                 /\*  (?<LEVEL>)      # On opening push level" & vbCrLf & "                                 | " & vbCrLf & "                                 \*/ (?<-LEVEL>)     # On closing pop level" & vbCrLf & "                                 |" & vbCrLf & "                                 (?! /\* | \*/ ) . # Match any char unless the opening and closing strings   " & vbCrLf & "                                 )+                         # /* or */ in the lookahead string" & vbCrLf & "                                 (?(LEVEL)(?!))             # If level exists then fail" & vbCrLf & "                                 \*/"


            'first try to do its best with string and comments detection
            'as all fails because of multiline stuff, recursion.. whatever we dont want to
            'handle with comment which might have or commend string themself
            Dim sMaskStringsAndComments As String = If(removeMultilineComments, blockCommentDotNEt & "|", "") &
                                                     If(removeSinglelineComments, lineComment & "|" & lineCommentSpecial & "|", "") &
                                                     litStr & "|" & systemNames & "|" & systemNames2

            ' The pattern also matches quoted literals and [ ] or double-quoted names so that a
            ' comment marker inside them is consumed as part of that literal or name and never
            ' treated as a comment. The block comment part relies on IgnorePatternWhitespace for
            ' its spaces and # notes, and on Singleline so that . crosses lines.
            Return Regex.Replace(input, sMaskStringsAndComments,
                    Function([me] As Match)
                        Dim String_Renamed As String
                        ' Block comments keep their line breaks only when positions are preserved;
                        ' otherwise they vanish along with their line breaks, shifting later line
                        ' numbers. Line comments keep their line breaks in both modes.
                        If [me].Value.StartsWith("/*") AndAlso preservePositions Then

                            'comment
                            String_Renamed = anyButLineBreakNoneGreedy.Replace([me].Value, " ") ' #of LineBreaks

                        ElseIf [me].Value.StartsWith("/*") AndAlso Not preservePositions Then

                            'comment
                            String_Renamed = ""

                        ElseIf [me].Value.StartsWith(CommentString) AndAlso preservePositions Then

                            'comment
                            String_Renamed = anyButLineBreakNoneGreedy.Replace([me].Value, " ") ' #of LineBreaks

                        ElseIf [me].Value.StartsWith(CommentString) AndAlso Not preservePositions Then

                            'comment
                            String_Renamed = anyButLineBreakNoneGreedy.Replace([me].Value, "")

                        ElseIf ([me].Value.StartsWith("[")) OrElse ([me].Value.StartsWith("""")) Then

                            'important string -> do nothing
                            String_Renamed = [me].Value

                        Else

                            'default if no option is chosen
                            If removeLiterals = False Then

                                'keep everything as is
                                String_Renamed = [me].Value

                            ElseIf removeLiterals AndAlso preservePositions Then

                                '(normal single quoted) string literal -> replace by ' ' leaving the postitions untouched
                                String_Renamed = "'" + anyButLineBreakNoneGreedy.Replace([me].Value, " ").Substring(1, anyButLineBreakNoneGreedy.Replace([me].Value, " ").Length - 2) + "'"

                            ElseIf removeLiterals AndAlso Not preservePositions Then

                                '(normal single quoted) string literal -> replace by ''
                                String_Renamed = "''"
                            Else

                                'literal detected but replacment forgotten
                                Throw New NotImplementedException()

                            End If

                        End If

                        Return String_Renamed

                    End Function, RegexOptions.IgnorePatternWhitespace Or RegexOptions.Singleline)
        End Function

        ''' <summary>
        ''' Used only by when processing input from files (not db)
        ''' </summary>
        Public Class QuerySplits

            ''' <summary>
            ''' BatchProps must not be Nothing, since its Length is read.
            ''' </summary>
            Public Sub New(Query As String, OperationType As QuerySplittersEnum, LplProps As String, BatchProps As String, TableName As String, SplitStartLineNo As Integer)
                Me.Query = Query
                Me.OperationType = OperationType
                Me.LplProps = LplProps
                Me.BatchProps = BatchProps
                If Me.BatchProps.Length > 0 Then
                    Me.LplProps = LplProps & " " & BatchProps
                End If

                Me.TableName = TableName
                ' From SplitQuery this is the 1-based line index of the separator that closed the
                ' split, or the last line.
                Me.SplitEndLineNo = SplitStartLineNo

                'CreateQueryProperties Command Property Args if found 
                If Not String.IsNullOrWhiteSpace(LplProps) Then QueryProperies = New CommandLineArguments(LplProps)
                If Not String.IsNullOrWhiteSpace(BatchProps) Then BatchProperies = New CommandLineArguments(BatchProps)


            End Sub

            Public Property Query As String

            Public Property OperationType As QuerySplittersEnum = QueryHelpers.QuerySplittersEnum.GO

            Public Property LplProps As String = ""

            Private Property BatchProps As String = ""

            ''' <summary>
            ''' The default "Table" only holds for code that never calls the constructor, which
            ''' always assigns the argument; from SplitQuery it is "" when no TABLE NAME line was
            ''' seen.
            ''' </summary>
            Public Property TableName As String = "Table"

            Public Property SplitEndLineNo As Integer = 0

            Public Property QueryProperies As CommandLineArguments = Nothing

            Public Property BatchProperies As CommandLineArguments = Nothing

        End Class

    End Class

End Namespace
