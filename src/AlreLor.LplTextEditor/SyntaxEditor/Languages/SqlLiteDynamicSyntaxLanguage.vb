Imports ActiproSoftware.SyntaxEditor
Imports ActiproSoftware.SyntaxEditor.Addons
Imports ActiproSoftware.SyntaxEditor.Addons.Dynamic
Imports AlreLor.Extensions

Namespace SyntaxEditor.Languages
    Public Class SqlLiteDynamicSyntaxLanguage
        Inherits SqlLikeDynamicSyntaxLanguageBase

        ''' <summary>
        ''' Cache of the finished table; Nothing until the first LoadCodeComletionTable call, and
        ''' the shown code never resets it.
        ''' </summary>
        Private m_sqLiteFunctions As DataTable

        Sub New()
            Language = ucLplTextEditor.Language.SQLite
        End Sub

        Sub New(key As String, secure As Boolean)
            MyBase.New(key, secure)
            Language = ucLplTextEditor.Language.SQLite
        End Sub

        ''' <summary>
        ''' Returns the cached table when present, so the connection and queries run only on the
        ''' first call per instance.
        ''' </summary>
        Protected Overrides Function LoadCodeComletionTable() As DataTable
            If m_sqLiteFunctions IsNot Nothing Then Return m_sqLiteFunctions
            ' The database lives only in memory and is disposed at End Using, so the returned
            ' table keeps no open connection.
            Using conn = New System.Data.SQLite.SQLiteConnection("Data Source=:memory:;Version=3;New=True;")
                conn.Open()

                Try
                    ' The completion extension gets its own Try so that, outside a debugger, its
                    ' failure doesn't stop the remaining loads; the keyword query below then fails
                    ' and falls back to lexical patterns.
                    Try
                        conn.LoadExtension("SQLite.Interop.dll", "sqlite3_completion_init")
                    Catch ex As Exception
                        If Debugger.IsAttached Then
                            Throw
                        End If
                    End Try
                    ' These loads share one Try: the first one that throws skips every later load,
                    ' and without a debugger the error is swallowed and the table is built from
                    ' whatever functions are registered by then.
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_xml_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_json_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_re_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_regexp_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_csv_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_decimal_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_eval_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_exec_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_explain_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_fileio_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_ieee_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_nextchar_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_ora_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_percentile_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_prefixes_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_series_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_spellfix_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_stats_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_text_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_totype_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_uuid_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_zipfile_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_crypto_init")
                    conn.LoadExtension("SQLite.Interop.dll", "sqlite3_fts5_init")
                    ' These three entry points are loaded only in a 64-bit process.
                    If Environment.Is64BitProcess Then
                        conn.LoadExtension("SQLite.Interop.dll", "sqlite3_zorder_init")
                        conn.LoadExtension("SQLite.Interop.dll", "sqlite3_unicode_init")
                        conn.LoadExtension("SQLite.Interop.dll", "sqlite3_vsv_init")
                    End If
                Catch ex As Exception
                    If Debugger.IsAttached Then
                        Throw
                    End If
                End Try

                Try
                    ' Any exception from the helper is ignored, even with a debugger attached, and
                    ' the function query below still runs on this connection.
                    PortableLogParser.Common.SQLiteExtensions.Helpers.BindAllFunction(conn)
                Catch ex As Exception
                End Try

                m_sqLiteFunctions = New DataTable

                ' The null-conditional yields Nothing when DefaultState is not a
                ' DynamicLexicalState, and then both keyword rows and pattern rows are skipped.
                Dim lpsSource = TryCast(LexicalStates("DefaultState"), DynamicLexicalState)?.LexicalPatternGroups
                m_sqLiteFunctions.Columns.Add("Type")
                m_sqLiteFunctions.Columns.Add("Keyword")
                m_sqLiteFunctions.Columns.Add("Description")
                m_sqLiteFunctions.Columns.Add("Example")
                m_sqLiteFunctions.Columns.Add("Code Insight")
                ' Only this column is typed (Boolean); the others are added as string columns. No
                ' row built here sets Exclude, so every row keeps False.
                m_sqLiteFunctions.Columns.Add("Exclude", GetType(Boolean)).DefaultValue = False
                If lpsSource IsNot Nothing Then
                    ' Keyword rows are only added when the default lexical state supplies pattern
                    ' groups.
                    Dim excludeGroups() As String = {"OperatorTokenPaternGroup", "DataTypePaternGroup"}
                    ' Get the all disctinct Commands
                    Try
                        ' COLLATE nocase makes DISTINCT treat "SELECT" and "select" as one
                        ' candidate; 'main' is filtered out and the list is sorted on the first
                        ' column.
                        Dim vSchemaAdapter = New System.Data.SQLite.SQLiteDataAdapter("SELECT DISTINCT candidate COLLATE nocase AS name FROM completion('', '') where candidate != 'main' ORDER BY 1;", conn)
                        Dim vKeywords = New DataTable
                        vSchemaAdapter.Fill(vKeywords)
                        For Each vTable As DataRow In vKeywords.Rows
                            Dim values As DataRow = m_sqLiteFunctions.NewRow()
                            values("Type") = "ReservedWordPaternGroup"
                            values("Keyword") = vTable("name").ToString()
                            values("Description") = $"{vTable("name").ToString()} is a SQLite keyword. To find out more please read the SQLite documentation."
                            m_sqLiteFunctions.Rows.Add(values)

                        Next
                    Catch ex As Exception
                        If Debugger.IsAttached Then
                            Throw
                        End If
                        ' When the completion query fails outside a debugger,
                        ' ReservedWordPaternGroup joins the list so reserved words come from the
                        ' lexical patterns instead of the query.
                        excludeGroups = {"ReservedWordPaternGroup", "OperatorTokenPaternGroup", "DataTypePaternGroup"}
                    End Try
                    ' Only groups whose key IsIn reports as one of excludeGroups add rows; each
                    ' pattern becomes a row with the group key as Type and the raw pattern text as
                    ' Keyword, leaving Description, Example and Code Insight empty.
                    For Each lpg As LexicalPatternGroup In lpsSource
                        If lpg.Key.IsIn(excludeGroups, True) Then
                            For Each lp As LexicalPattern In lpg
                                Dim values As DataRow = m_sqLiteFunctions.NewRow()
                                values("Type") = lpg.Key
                                values("Keyword") = lp.Pattern
                                m_sqLiteFunctions.Rows.Add(values)
                            Next
                        End If
                    Next
                End If

                ' The flags column starts with builtin or extension and appends each named flag
                ' bit that is set, e.g. "builtin, deterministic"; with none set, group_concat
                ' gives NULL, the concatenation stays NULL and ifnull leaves just "builtin".
                Dim vFunctionsAdapter = New System.Data.SQLite.SQLiteDataAdapter("select name
                                     , case type
                                       when 's' then 'scalar'
                                       when 'w' then 'aggregate'
                                       when 'a' then 'window'
                                       end as ""type""
                                     , narg as ""arg-count""
	                                 , Builtin
                                     , enc as ""preferred-text-encoding""
                                     , ((case WHEN Builtin = 1 then 'builtin' ELSE 'extension' end)  || ifnull(( select ', ' || group_concat(f, ', ') from
                                         ( select case when (flags & 0x000000800)!=0 then 'deterministic' end as f
                                           union all
                                           select case when (flags & 0x000080000)!=0 then 'directonly' end as f
                                           union all
                                           select case when (flags & 0x000100000)!=0 then 'subtype' end as f
                                           union all
                                           select case when (flags & 0x000200000)!=0 then 'innocuous' end as f
                                         )       
                                       ), '') ) as ""flags""
                                  from pragma_function_list
                                  order BY name, ""arg-count"";", conn)
                Dim vSchema As New DataTable
                ' Not inside a Try: a failure here propagates to the caller, and because the field
                ' is already assigned, a later call returns the table as built up to that point.
                vFunctionsAdapter.Fill(vSchema)

                For Each vTable As DataRow In vSchema.Rows
                    Dim values As DataRow = m_sqLiteFunctions.NewRow()
                    ' The query above labels SQLite's window-capable functions (the built-in
                    ' aggregates such as count and sum) "aggregate" and plain aggregates "window";
                    ' both go to the aggregate group, every other type to the function group.
                    values("Type") = If(vTable("type").ToString() = "aggregate" OrElse vTable("type").ToString() = "window", "AgregateFunctionPaternGroup", "FunctionPaternGroup")
                    values("Keyword") = vTable("name").ToString()

                    Dim StringBuilderCI = New Text.StringBuilder()

                    ' A negative count, which SQLite uses for variadic functions, skips the loop
                    ' below and yields an empty list such as "f()".
                    Dim vNumberOfArgs = CInt(vTable("arg-count"))
                    StringBuilderCI.Append(vTable("name").ToString())
                    Dim vIndex As Integer = 1
                    Dim isFirst As Boolean = True

                    StringBuilderCI.Append("(")

                    ' Builds numbered placeholders: with 2 arguments the signature becomes
                    ' "f(arg1, arg2)".
                    While vIndex <= vNumberOfArgs
                        If Not isFirst Then
                            StringBuilderCI.Append(", ")
                        End If
                        StringBuilderCI.Append($"arg{vIndex}")
                        vIndex += 1
                        isFirst = False
                    End While

                    StringBuilderCI.Append(")")

                    Dim vArgsToken As String = "variable number of arguments"

                    ' Zero gives "no arguments", one gives "one argument", 2 gives "2 arguments";
                    ' a negative count fails every test and keeps "variable number of arguments".
                    If vNumberOfArgs = 0 Then
                        vArgsToken = "no arguments"
                    ElseIf vNumberOfArgs = 1 Then
                        vArgsToken = "one argument"
                    ElseIf vNumberOfArgs > 0 Then
                        vArgsToken = vNumberOfArgs.ToString() & " arguments"
                    End If

                    ' The encoding column feeds no row field, so overloads that differ only in
                    ' encoding produce identical rows and collapse in the distinct pass at the
                    ' end.
                    values("Description") = $"{vTable("name").ToString()} is {If(vTable("Builtin") = 1, "a built in", " an extension")} {vTable("type").ToString()} function . Accepts {vArgsToken}. Other features: {vTable("flags").ToString()}"
                    ' The generated signature serves both as the example and as the code-insight
                    ' text.
                    values("Example") = StringBuilderCI.ToString()

                    values("Code Insight") = StringBuilderCI.ToString()

                    m_sqLiteFunctions.Rows.Add(values)
                Next

            End Using

            ' Rows that match in all six columns are removed once, and that table is the one cached.
            m_sqLiteFunctions = New DataView(m_sqLiteFunctions).ToTable(True, "Type", "Keyword", "Description", "Example", "Code Insight", "Exclude")
            ' Later calls get this deduplicated copy from the cache check at the top of the
            ' method.
            Return m_sqLiteFunctions
        End Function
    End Class
End Namespace
