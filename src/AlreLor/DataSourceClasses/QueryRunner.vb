' Runs a query script against a DataSourceBase and gathers every command's results into one
' DataSet. PreProcessQuery rewrites the text first: imported text is inlined, <% %> VB.Net
' snippets are evaluated into text, and values from "-- define:" lines and from Constants fill
' #Name# tokens. RunQuery splits the prepared text into commands and runs each through
' SqlDataSource.GetData. It then combines each command's tables with earlier results according to
' that command's operation type, and turns failures into error tables. Errors, HasErrors, Output
' and the two totals are reset at the start of each RunQuery. Constants and QueryProperties are
' read during preprocessing, so they must be set before RunQuery is called.
Imports AlreLor.Utilities
Imports System.Text
Imports System.Text.RegularExpressions
Imports AlreLor.DataSourceClasses.QueryHelpers
Imports AlreLor.CommonServiceProviders
Imports AlreLor.TextUtils

Namespace DataSourceClasses
    Public Class QueryRunner

        ''' <summary>
        ''' Executes each split command through GetData; its own Output text is copied into this
        ''' runner's log after each command and into DebugDetails when preprocessing fails.
        ''' </summary>
        Public Property SqlDataSource As DataSourceBase

        Public Sub New(datasource As DataSourceBase)
            Me.SqlDataSource = datasource
        End Sub

        Public Property HasErrors As Boolean = False
        Public Property Errors As New List(Of String)

        '''<summary>
        ''' handles in-line script pre-processing
        '''</summary>
        Public Shared m_regexVbScript As New Regex("<%(?<VbCode>.*?)%>", RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)

        Private Function EvaluateVbNetScript(qry As String) As String
            ' Text without any <% %> block is returned unchanged, and no evaluator work is done.
            If m_regexVbScript.Matches(qry).Count = 0 Then Return qry
            Dim VbProcessingErrors As Boolean = False
            With New VBEvalProvider
                Dim vb As New StringBuilder
                ' The generated program declares Output first: literal segments become
                ' Output.Append calls and code segments are pasted verbatim, so "<% For i = 1 To 3
                ' %>x<% Next %>" appends "x" three times.
                vb.AppendLine("Dim Output As New System.Text.StringBuilder")
                Dim isVbCode As Boolean = False
                ' Regex.Split includes captured group text in its result, so elements alternate
                ' literal, code, literal; "a<%b%>c" splits into "a", "b", "c".
                For Each vbLine In m_regexVbScript.Split(qry)
                    If vbLine IsNot Nothing Then
                        If isVbCode Then
                            vb.AppendLine(vbLine)
                        Else
                            vb.Append("Output.Append(""")
                            ' Quotes are doubled to stay valid inside a VB string literal, and
                            ' each CRLF closes the Append, emits Output.AppendLine() and reopens
                            ' Append, so a line break in the text is reproduced in the output.
                            vb.Append(vbLine.Replace("""", """""").Replace(vbCrLf, """) " & vbCrLf & "Output.AppendLine()" & vbCrLf & "Output.Append("""))
                            vb.Append(""")")
                            vb.AppendLine()
                        End If
                    End If
                    ' The flip runs for every element, even a skipped one, so literal and code
                    ' positions stay in step with the Split order.
                    isVbCode = Not isVbCode
                Next
                vb.AppendLine()
                vb.AppendLine("Return Output.ToString()")
                ' The generated body ends with Return Output.ToString(), so the evaluated value is
                ' the assembled query text; QueryProperties is passed to Eval with it.
                Dim resault As String = CStr(.Eval(vb.ToString(), QueryProperties))
                Dim vbError As New StringBuilder
                vbError.Append("VB.Net code:")
                vbError.Append(vbCrLf)
                vbError.Append(vb.ToString())
                vbError.Append(vbCrLf)
                vbError.Append(vbCrLf)
                VbProcessingErrors = False
                ' The evaluated text replaces qry only when compilation produced no errors.
                If .CompilerErrors.Count = 0 Then
                    qry = resault
                Else
                    ' On failure the generated source and each error's line, column, number and
                    ' text go into Errors, and an empty string is returned instead of the query.
                    VbProcessingErrors = True
                    vbError.Append("INLINE VB.NET COMPILE ERRORS:")
                    vbError.Append(vbCrLf)
                    For Each C As CodeDom.Compiler.CompilerError In .CompilerErrors
                        vbError.Append("Line ")
                        vbError.Append(C.Line)
                        vbError.Append(" Column ")
                        vbError.Append(C.Column)
                        vbError.Append(": ")
                        vbError.Append(C.ErrorNumber)
                        vbError.Append(" ")
                        vbError.Append(C.ErrorText)
                        vbError.Append(vbCrLf)
                    Next
                    vbError.Append("Note: scripting engine implements older versions of C# 4.0 and Visual Basic 9.0 ")
                    vbError.Append(vbCrLf)
                End If

                If VbProcessingErrors Then
                    HasErrors = True
                    Errors.Add("In-line VB.Net Compile Error" & vbCrLf & vbError.ToString)
                End If
            End With
            If VbProcessingErrors Then
                Return ""
            Else
                Return qry
            End If
        End Function


        ''' <summary>
        ''' Named values applied after the script's own defines; a value starting with ".net." (any
        ''' case) is read as a shared property path instead of literal text.
        ''' </summary>
        Public Property Constants As New Dictionary(Of String, String)

        ''' <summary>
        ''' Steps run in a fixed order: imports are inlined, script blocks are evaluated, define
        ''' lines are substituted, then Constants, so a define or constant value can come from
        ''' script output.
        ''' </summary>
        Public Function PreProcessQuery(qry As String) As String

            '---
            qry = TextHelpers.ProcessImportText(qry, "--")

            '---
            qry = Me.EvaluateVbNetScript(qry)
            ' An empty result, from empty input or from a script compile failure, ends
            ' preprocessing before any substitution.
            If String.IsNullOrEmpty(qry) Then Return qry

            '---
            Dim consts As New Dictionary(Of String, String)
            ' Matches lines such as "-- define: Year = 2020" giving const "Year" and value "2020";
            ' the line must end with a line break, and a later define of the same name overwrites
            ' an earlier one.
            Dim matches = Regex.Matches(qry, "^\s*--\s*(?:define)\:\s+(?<const>\w+)\s*(?:\s+|=)\s*(?<value>.*?)(?:\r\n|\r|\n|\n\r)", RegexOptions.Multiline Or RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            For Each match As Match In matches
                If Not String.IsNullOrEmpty(match.Groups(0).Value) Then
                    consts(match.Groups("const").Value) = match.Groups("value").Value
                End If
            Next
            qry = StringHelpers.ReplacePlaceholders(qry, consts, "#(\w+)#")

            '---
            For Each kv In Constants
                ' A ".net." value has the prefix removed and the rest passed to
                ' GetSharedPropertyValue; if that throws, the error text itself becomes the value
                ' and is also added to Errors.
                Dim obj = kv.Value.ToString()
                If obj.ToLower.StartsWith(".net.") Then
                    obj = obj.Remove(0, ".net.".Length)
                    Try
                        obj = ReflectionHelpers.GetSharedPropertyValue(obj)
                    Catch ex As Exception
                        HasErrors = True
                        obj = $">>>> ERROR GETTIG SHRED PROPERTY VALUE: {ex.Message} <<<<"
                        Errors.Add(obj)
                    End Try
                Else
                    obj = obj.ToString()
                End If
                ' A Nothing result is stored as an empty string; a constant with the same name as
                ' a define replaces its entry in consts.
                consts(kv.Key) = If(obj?.ToString(), "")
            Next
            qry = StringHelpers.ReplacePlaceholders(qry, consts, "#(\w+)#")

            '---
            Return qry
        End Function

        Public ReadOnly Property Output As New StringBuilder

        ''' <summary>
        ''' Passed to the script evaluator together with the generated code for in-line &lt;% %&gt;
        ''' blocks.
        ''' </summary>
        Public Property QueryProperties As String

        ''' <summary>
        ''' Sum of row counts of all tables returned by the commands of the last RunQuery, counted
        ''' before any merging.
        ''' </summary>
        Public TotalOutputUnitsProcessed As Int64 = 0
        Public TotalOutputColumns As Int64 = 0
        ''' <summary>
        ''' Returns one DataSet: data tables combined across commands, plus one error table for each
        ''' failing command.
        ''' </summary>
        Public Function RunQuery(qry As String) As DataSet
            Me.HasErrors = False
            Me.Errors.Clear()
            Me.Output.Clear()
            Me.TotalOutputUnitsProcessed = 0
            Me.TotalOutputColumns = 0

            Dim qryPreprocessed As String
            ' Only a preprocessing failure stops the run; it returns a DataSet holding a single
            ' error table with the raw query and the data source's output.
            Try
                qryPreprocessed = Me.PreProcessQuery(qry)
            Catch ex As Exception
                Dim dt As New DataTable("INLINE SCRIPT EXECUTION ERROR")
                dt.Columns.Add("ErrorMessage")
                dt.Columns.Add("Query")
                dt.Columns.Add("DebugDetails")
                Me.HasErrors = True
                Me.Errors.Add(ex.Message)
                Dim DS As New DataSet
                Dim R As DataRow = dt.NewRow
                R("ErrorMessage") = ex.Message
                R("Query") = qry
                R("DebugDetails") = Me.SqlDataSource.Output.ToString() + vbCrLf + ex.ToString
                dt.Rows.Add(R)
                If DS.Tables.Contains(dt.TableName) = False Then
                    DS.Tables.Add(dt)
                End If
                Return DS
            End Try

            '--- run quiry
            Dim ds_final As New DataSet("QueryResults")
            Dim errTables As New List(Of DataTable)
            ' Each operation carries its command text, an OperationType that selects how its
            ' tables combine with earlier results, a TableName, SplitEndLineNo and LplProps.
            Dim dbops = SplitQuery(qryPreprocessed)

            Dim QueryIndex As Integer = 1
            ' Start and finish banners for each command are written only when the script holds
            ' more than one command.
            If dbops.Count > 1 Then
                Output.AppendLine("Executing multiple queries in a single command.")
            End If

            For Each Execute In dbops
                Dim datestart = Now
                Dim rows_retrieved As Int64 = 0
                Dim columns_retrieved As Integer = 0

                Try
                    If dbops.Count > 1 Then
                        Output.AppendLine($"----- COMMAND {QueryIndex} EXECUTION STARTED: {datestart:d} {datestart:T}. -----")
                        Output.AppendLine(Execute.Query.Trim())
                    End If

                    Dim ds_dbresults As DataSet = Me.SqlDataSource.GetData(Execute.Query)

                    Output.AppendLine(Execute.OperationType.ToString("G"))
                    If Me.SqlDataSource.Output.Length > 0 Then
                        Output.AppendLine("OUTPUT:")
                        Output.AppendLine(Me.SqlDataSource.Output.ToString().Trim())
                    End If
                    ' Commands that return no tables, or a single table with no columns, add
                    ' nothing to ds_final.
                    If (ds_dbresults?.Tables?.Count = 0) OrElse
                       (ds_dbresults?.Tables?.Count = 1 AndAlso ds_dbresults.Tables(0).Columns.Count = 0) Then
                        Continue For
                    End If
                    ' Rows and columns are counted from the raw results, so tables later merged
                    ' into one are not counted twice.
                    For Each tbl As DataTable In ds_dbresults.Tables
                        rows_retrieved = rows_retrieved + (tbl.Rows.Count())
                        columns_retrieved = columns_retrieved + tbl.Columns.Count
                    Next tbl

                    '--- processing
                    Dim dtCurrReseult As DataTable = Nothing
                    ' The first command that returns tables seeds ds_final. Each later command
                    ' merges against the last table in ds_final that is not an error table.
                    Dim dtLastData As DataTable = ds_final.Tables.Cast(Of DataTable)().LastOrDefault(Function(t) Not errTables.Contains(t))
                    ' Error tables are excluded as merge bases, so a failed command does not
                    ' become the target of the next command's operation.
                    If dtLastData IsNot Nothing Then
                        dtCurrReseult = dtLastData
                    Else
                        ' With no earlier data, all tables of this command are moved into ds_final
                        ' and dtCurrReseult stays Nothing, so the Select below is skipped.
                        DataSetHelpers.MoveTablesToDataSet(ds_final, ds_dbresults, Execute.TableName)
                    End If
                    If dtCurrReseult IsNot Nothing Then
                        Select Case Execute.OperationType
                            Case QuerySplittersEnum.APPENT_TO_FIRST_ROW,
                                 QuerySplittersEnum.UNION,
                                 QuerySplittersEnum.UNION_ALL,
                                 QuerySplittersEnum.INTERSECT_ALL,
                                 QuerySplittersEnum.JOIN_ON_SAME_COLUMNS,
                                 QuerySplittersEnum.RELATION_ON_SAME_COLUMNS,
                                 QuerySplittersEnum.JOIN_ON_FIRST_COLUMN,
                                 QuerySplittersEnum.RELATION_ON_FIRST_COLUMN
                                ' The tables are copied into a list first, so the loop does not
                                ' enumerate ds_dbresults.Tables while tables are moved out of it.
                                Dim tbls As New List(Of DataTable)
                                For Each tbl As DataTable In ds_dbresults.Tables
                                    tbls.Add(tbl)
                                Next
                                For Each dt_novi In tbls
                                    If Execute.OperationType = QuerySplittersEnum.RELATION_ON_FIRST_COLUMN OrElse
                                       Execute.OperationType = QuerySplittersEnum.RELATION_ON_SAME_COLUMNS Then
                                        'this does not move new table to previous table
                                        DataSetHelpers.MoveTablesToDataSet(ds_final, dt_novi, Execute.TableName)
                                        ' For relation types the new table is kept as its own
                                        ' table, and the operation's return value is not used.
                                        ProcessTableOperation(dtCurrReseult, dt_novi, Execute.OperationType)
                                    ElseIf Execute.OperationType = QuerySplittersEnum.JOIN_ON_FIRST_COLUMN OrElse
                                       Execute.OperationType = QuerySplittersEnum.JOIN_ON_SAME_COLUMNS Then
                                        'moves new table to previous table
                                        Dim returnts = ProcessTableOperation(dtCurrReseult, dt_novi, Execute.OperationType)
                                        DataSetHelpers.MoveTablesToDataSet(ds_final, returnts, Execute.TableName)
                                        ' The joined result takes the old base's place: the base
                                        ' is removed and the last table in ds_final becomes the
                                        ' new base, so the next table from this command joins
                                        ' against it.
                                        ds_final.Tables.Remove(dtCurrReseult)
                                        dtCurrReseult = ds_final.Tables(ds_final.Tables.Count - 1)
                                    Else
                                        ' Union, intersect and append results are added as new
                                        ' tables, while the base stays the same for every table of
                                        ' this command.
                                        Dim returnts = ProcessTableOperation(dtCurrReseult, dt_novi, Execute.OperationType)
                                        DataSetHelpers.MoveTablesToDataSet(ds_final, returnts, Execute.TableName)
                                    End If
                                Next
                            Case Else
                                ' Other operation types add their tables to ds_final as they are,
                                ' with no combining.
                                DataSetHelpers.MoveTablesToDataSet(ds_final, ds_dbresults, Execute.TableName)
                        End Select
                    End If
                Catch exc As Exception
                    Me.Errors.Add($"Error in batch {QueryIndex}: {exc.Message}")
                    Output.AppendLine("COMMAND EXECUTION  ERROR: " + exc.Message)
                    ' The batch number and target table name in the table name tell error tables
                    ' from different commands apart.
                    Dim dt As New DataTable("COMMAND EXECUTION ERROR ON BATCH " + QueryIndex.ToString() + " " + Execute.TableName)
                    dt.Columns.Add("Message")
                    dt.Columns.Add("Query")
                    dt.Columns.Add("QueryIndex", GetType(Integer))
                    dt.Columns.Add("ScriptLineNo", GetType(Integer))
                    dt.Columns.Add("BatchSeparator")
                    dt.Columns.Add("TableName")
                    dt.Columns.Add("CommandProperties")
                    dt.Columns.Add("ExceptionTime", GetType(DateTime))
                    dt.Columns.Add("Exception")

                    Dim R As DataRow = dt.NewRow
                    R("Message") = exc.Message
                    R("Query") = Execute.Query
                    R("QueryIndex") = QueryIndex.ToString()
                    R("ScriptLineNo") = Execute.SplitEndLineNo - 1
                    ' Only operation types with a numeric value above zero are recorded as a
                    ' separator; otherwise the cell holds Nothing.
                    R("BatchSeparator") = If(CInt(Execute.OperationType) > 0, Execute.OperationType.ToString("G"), Nothing)
                    R("TableName") = Execute.TableName
                    R("CommandProperties") = Execute.LplProps
                    R("ExceptionTime") = DateTime.Now
                    ' The full exception with stack trace is shown only in debug mode; otherwise
                    ' the type name and a trimmed message are shown.
                    R("Exception") = If(CommonServiceProviders.AppContext.DebugMode, exc.ToString, $"{exc.GetType.FullName}: {GetErrorMessage(exc)}")
                    dt.Rows.Add(R)
                    DataSetHelpers.MoveTablesToDataSet(ds_final, dt, Nothing)
                    ' Listing the table here keeps it from being chosen as the merge base for
                    ' later commands.
                    errTables.Add(dt)
                End Try
                If dbops.Count > 1 Then
                    Dim timeDiff = DateTime.Now.Subtract(datestart)
                    ' TimeSpan text such as "00:00:01.5000000" is cut to its first eight
                    ' characters, "00:00:01".
                    Dim timeStr = "Time: " & timeDiff.ToString.Substring(0, 8)
                    Output.AppendLine($"----- COMMAND {QueryIndex} EXECUTION FINISHED: {DateTime.Now:d} {DateTime.Now:T}. {timeStr} -----")
                End If
                QueryIndex += 1
                Me.TotalOutputUnitsProcessed += rows_retrieved
                Me.TotalOutputColumns += columns_retrieved
            Next
            Return ds_final
        End Function

        Private Function GetErrorMessage(exc As Exception) As String
            Dim ErrMsg As String = exc.Message
            ' For SQLite exceptions whose message contains "--->", only the text before the first
            ' marker is kept, with one specific CRLF-prefixed exception type name removed from it.
            If exc.GetType.FullName = "System.Data.SQLite.SQLiteException" AndAlso ErrMsg.IndexOf("--->") >= 0 Then
                ErrMsg = ErrMsg.Substring(0, ErrMsg.IndexOf("--->")).Replace(vbCrLf & "AlreLor.LogParser.InputFormats.LogparserCustomPluginException", "")
            End If
            Return ErrMsg
        End Function

    End Class
End Namespace
