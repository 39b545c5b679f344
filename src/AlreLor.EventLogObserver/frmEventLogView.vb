' Runs SQL scripts against an in-memory SQLite connection and shows the combined result DataSet in
' a grid, with ribbon commands to reload, configure the data source, edit a custom query and open
' dashboards bound to the same data. A query passes through PreProcessQuery (import expansion,
' optional inline VB.NET evaluation of <% %> blocks, then "-- define:" substitution), is split
' into batches, and each batch is filled on a worker task. A shared CancellationTokenSource lets
' the Reload button and form closing abort a run. StartWork and StopWork bracket each run: they
' swap the Reload button to Abort and back, and StopWork reapplies the row highlighting. The last
' run that completed without batch errors is kept so Reload can repeat it.
Imports System.Threading
Imports AlreLor.WinForms
Imports AlreLor.LplTextEditor
Imports System.Text
Imports System.Text.RegularExpressions
Public Class frmEventLogView
    ''' <summary>
    ''' Source of the default query (GetQuery), the virtual table statement, the input type, the
    ''' event type column and the DataSourceOptions handed to every VB evaluation.
    ''' ConfigureDataSource replaces it when its dialog returns OK.
    ''' </summary>
    Public Property QueryOptions As New PortableLogParser.Common.QueryBuilder

    ''' <summary>
    ''' When this is null or whitespace at load time, the "open default dashboard" ribbon item is
    ''' hidden. Otherwise OpenDefaultDashboard joins it to the user documents folder with the
    ''' ".EventLogObserver" extension.
    ''' </summary>
    Public Property DefaultDashboardName As String = Nothing

    Public Property LogName As String

    ''' <summary>
    ''' Other exception types return Message unchanged. For an exception whose type full name is the
    ''' SQLite exception and whose message contains "---&gt;", only the text before the first
    ''' "---&gt;" is kept, and the line break plus plugin exception type name is removed from it.
    ''' For example, "Bad input" + CRLF +
    ''' "AlreLor.LogParser.InputFormats.LogparserCustomPluginException ---&gt; details" becomes "Bad
    ''' input ".
    ''' </summary>
    Private Function GetErrorMessage(exc As Exception) As String
        Dim msg = exc.Message
        If exc.GetType().FullName = "System.Data.SQLite.SQLiteException" AndAlso msg.IndexOf("--->") >= 0 Then
            msg = msg.Substring(0, msg.IndexOf("--->")).Replace(vbCrLf & "AlreLor.LogParser.InputFormats.LogparserCustomPluginException", "")
        End If
        Return msg
    End Function

    ''' <summary>
    ''' The lazy ".*?" stops at the nearest "%&gt;", so each block ends at its own closing tag.
    ''' Singleline lets a block span several lines. The one shared instance serves Matches, Replace
    ''' and Split below, and all three see the same blocks in the same order.
    ''' </summary>
    Public Shared m_regexVbScript As New Regex("<%(?<VbCode>.*?)%>", RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' The order matters. Imports are expanded first, so imported text can carry scripts and
    ''' defines. Scripts run next, so their output can emit "-- define:" lines. Defines are applied
    ''' last. With "-- define: Top 10" followed by a line break and "SELECT #Top#", the map gets Top
    ''' = "10" and is passed with the pattern #(\w+)# to ReplacePlaceholders.
    ''' </summary>
    Protected Function PreProcessQuery(qry As String) As String
        qry = TextUtils.TextHelpers.ProcessImportText(qry, "--")

        qry = EvaluateVbNetScript(qry)

        Dim properties = New Dictionary(Of String, String)()
        ' A define must start its line (after optional whitespace) and end with a line break. A
        ' define on the last line with no trailing newline is therefore not collected. The name
        ' and value may be separated by whitespace or "=", so both "Top 10" and "Top = 10" yield
        ' Top = "10".
        Dim matches = Regex.Matches(qry, "^\s*--\s*(?:define)\:\s+(?<const>\w+)\s*(?:\s+|=)\s*(?<value>.*?)(?:\r\n|\r|\n|\n\r)", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.ExplicitCapture)
        For Each m As Match In matches
            If Not String.IsNullOrEmpty(m.Groups(0).Value) Then
                ' Assigning by key means a later define of the same name overrides an earlier one
                ' instead of throwing.
                properties(m.Groups("const").Value) = m.Groups("value").Value
            End If
        Next
        qry = Utilities.StringHelpers.ReplacePlaceholders(qry, properties, "#(\w+)#")

        Return qry
    End Function

    ''' <summary>
    ''' Returns the text unchanged when scripting is off in the settings or the text has no &lt;%
    ''' %&gt; block. Otherwise the first line picks the separated or combined mode. On a compile
    ''' error it throws, and the exception travels out of PreProcessQuery into ExecuteQuery's catch,
    ''' so no batch runs.
    ''' </summary>
    Private Function EvaluateVbNetScript(qry As String) As String
        If MyAppSettings.Options.UseVbNetScript = False Then Return qry
        Dim matches = m_regexVbScript.Matches(qry)
        If matches.Count = 0 Then
            Return qry
        End If
        Dim hasErrors As Boolean = False

        ' Only the part before the first CRLF is inspected. It is lowercased, leading "-", "'" and
        ' "/" characters are trimmed, and spaces, colons, equals signs and underscores are passed
        ' to RemoveChars. The hyphen is kept. "-- lplprops-scriptmode: separated" thus reduces to
        ' "lplprops-scriptmodeseparated", which selects the separated mode.
        Dim propertiesLine = Utilities.StringHelpers.RemoveChars(qry.Substring(0, If(qry.IndexOf(vbCrLf) >= 0, qry.IndexOf(vbCrLf), qry.Length))?.ToLower().TrimStart("-"c, "'"c, "/"c), New Char() {" "c, ":"c, "="c, "_"c})

        ' A first line that names neither mode leaves the combined mode in effect.
        Dim scriptModeSeparated = False
        If propertiesLine.StartsWith("lplprops-scriptmodeseparated") OrElse propertiesLine.StartsWith("properties-scriptmodeseparated") OrElse propertiesLine.StartsWith("queryproperties-scriptmodeseparated") Then
            scriptModeSeparated = True
        ElseIf propertiesLine.StartsWith("lplprops-scriptmodecombined") OrElse propertiesLine.StartsWith("properties-scriptmodecombined") OrElse propertiesLine.StartsWith("queryproperties-scriptmodecombined") Then
            scriptModeSeparated = False
        End If

        ' One provider serves every Eval of this call. Its CompilerErrors is read right after each
        ' Eval to judge that evaluation.
        Dim vb = New Utilities.VBEvalProvider()

        ' Separated mode evaluates each block as its own program and later puts each block's
        ' result back where the block stood. The surrounding SQL text is left as it is.
        If scriptModeSeparated Then
            Dim replacements As New Specialized.StringCollection()
            For Each m As Match In matches
                ' Each block receives the current DataSourceOptions, and its result is converted
                ' with CStr before being stored.
                Dim res As String = CStr(vb.Eval(m.Groups("VbCode").Value, Me.QueryOptions.DataSourceOptions))

                Dim output As New StringBuilder()

                output.AppendLine("VB.Net code:")
                output.AppendLine(m.Groups("VbCode").Value)
                output.Append(vbCrLf)

                hasErrors = False
                If vb.CompilerErrors.Count = 0 Then
                    replacements.Add(res)
                Else
                    replacements.Add("<% COMPILE ERROR %>")
                    hasErrors = True
                    output.AppendLine("INLINE VB.NET COMPILE ERRORS:")
                    For Each vbErr As System.CodeDom.Compiler.CompilerError In vb.CompilerErrors
                        output.Append("Line ")
                        output.Append(vbErr.Line)
                        output.Append(" Column ")
                        output.Append(vbErr.Column)
                        output.Append(": ")
                        output.Append(vbErr.ErrorNumber)
                        output.Append(" ")
                        output.AppendLine(vbErr.ErrorText)
                    Next
                    ' The message carries the code of the failing block and each error's line,
                    ' column, number and text. The throw ends the whole evaluation at the first
                    ' failing block.
                    Throw New Exception("In-line VB.Net Compile Error. Note: scripting engine implements older versions of Visual Basic 9.0 " & vbCrLf & output.ToString())
                End If
                ' Each evaluated block's code is echoed to the main form's output window when a
                ' main form exists.
                GlobalAppProperties.MainForm?.Output.AppendLine(output.ToString().Trim, Nothing)
            Next
            ' The counter starts at -1 and is incremented before use, so the first match gets
            ' replacements(0). Replace visits the matches left to right, in the same order Matches
            ' listed them. With two blocks, the evaluator runs twice, with i = 0 and then i = 1.
            Dim i As Integer = -1
            Dim replaceEvaluator As New MatchEvaluator(Function(m As Match)
                                                           i += 1
                                                           Return replacements(i)
                                                       End Function)
            qry = m_regexVbScript.Replace(qry, replaceEvaluator)
        Else
            ' Combined mode turns the whole script into one VB program that builds the query in a
            ' StringBuilder named Output. Literal text becomes Output.Append calls, and code
            ' blocks are pasted in as statements. A block "For i = 1 To 3", then some text, then a
            ' block "Next" therefore emits that text three times.
            Dim vbText = New StringBuilder()
            vbText.AppendLine("Dim Output As New System.Text.StringBuilder")

            ' The pattern has a capturing group, so Split returns the captured code between the
            ' literal pieces. Tokens alternate literal, code, literal and so on, starting with a
            ' literal that may be empty. "A<%x%>B" gives "A", "x", "B". isSql is True on the code
            ' tokens.
            Dim tokens = m_regexVbScript.Split(qry)
            Dim isSql As Boolean = False
            For Each token In tokens
                If token IsNot Nothing Then
                    If isSql Then
                        vbText.AppendLine(token)
                    Else
                        vbText.Append("Output.Append(""")
                        ' Quotes are doubled to stay valid inside a VB string literal. Each CRLF
                        ' closes the current Append, emits Output.AppendLine() and opens a new
                        ' Append, because the literal cannot span lines. Text say "hi", a CRLF,
                        ' then x becomes Output.Append("say ""hi"""), Output.AppendLine(),
                        ' Output.Append("x"). Only the CRLF pair is split this way.
                        vbText.Append(token.Replace("""", """""").Replace(vbCrLf, """) " & vbCrLf & "Output.AppendLine()" & vbCrLf & "Output.Append("""))
                        vbText.Append(""")")
                        vbText.AppendLine()
                    End If
                End If
                isSql = Not isSql
            Next
            vbText.AppendLine()
            ' This final Return makes Eval's result the assembled text, which then replaces the
            ' entire query.
            vbText.AppendLine("Return Output.ToString()")

            ' The program is evaluated once, with the same DataSourceOptions as in separated mode.
            Dim resVb As String = CStr(vb.Eval(vbText.ToString(), Me.QueryOptions.DataSourceOptions))
            Dim outputW = New StringBuilder()

            outputW.Append("VB.Net code:")
            outputW.Append(vbCrLf)
            outputW.Append(vbText.ToString())
            outputW.Append(vbCrLf)
            outputW.Append(vbCrLf)

            hasErrors = False
            If vb.CompilerErrors.Count = 0 Then
                qry = resVb
            Else
                hasErrors = True
                outputW.Append("INLINE VB.NET COMPILE ERRORS:")
                outputW.Append(vbCrLf)
                For Each vbErr As System.CodeDom.Compiler.CompilerError In vb.CompilerErrors
                    outputW.Append("Line ")
                    outputW.Append(vbErr.Line)
                    outputW.Append(" Column ")
                    outputW.Append(vbErr.Column)
                    outputW.Append(": ")
                    outputW.Append(vbErr.ErrorNumber)
                    outputW.Append(" ")
                    outputW.Append(vbErr.ErrorText)
                    outputW.Append(vbCrLf)
                Next
                ' Compiler positions refer to the compiled program, not to the script as the user
                ' wrote it, so the generated listing is included in the message.
                Throw New Exception("In-line VB.Net Compile Error. Note: scripting engine implements older versions of Visual Basic 9.0 " & vbCrLf & outputW.ToString())
            End If
            If hasErrors = False Then
                ' On success, the generated program listing goes to the debug output.
                GlobalAppProperties.MainForm?.Output.AppendDebug(outputW.ToString())
            Else
                GlobalAppProperties.MainForm?.Output.AppendError(outputW.ToString())
            End If
        End If
        If hasErrors Then
            Return ""
        Else
            Return qry
        End If

    End Function

    ''' <summary>
    ''' Reads the EventId, Channel, Provider and Payload cells of the row and builds a map template
    ''' prefilled with them. The current Windows user is the author, and every payload line is added
    ''' as a "# " comment. The template opens in an editor, and if the editor returns OK, the edited
    ''' text is written to a file the user picks.
    ''' </summary>
    Private Sub CreateMapFileForSelectedRow(grid As DataGridControl, rowHandle As Integer)
        ' CStr on a DBNull cell throws InvalidCastException. The menu item's handler catches it
        ' and reports it through the application exception handler.
        Dim eventId = CStr(grid.ActiveView.GetRowCellValue(rowHandle, "EventId"))
        Dim channel = CStr(grid.ActiveView.GetRowCellValue(rowHandle, "Channel"))
        Dim provider = CStr(grid.ActiveView.GetRowCellValue(rowHandle, "Provider"))

        Dim sb = New System.Text.StringBuilder()
        sb.AppendLine($"Author: {Environment.UserName}")
        sb.AppendLine($"Description: Event description goes here without a period")
        sb.AppendLine($"EventId: {eventId}")
        sb.AppendLine($"Channel: {channel}")
        sb.AppendLine($"Provider: {provider}")
        sb.AppendLine($"# Sample map:")
        sb.AppendLine($"Maps:")
        sb.AppendLine($" -")
        sb.AppendLine($"    Property: PayloadData1")
        sb.AppendLine($"    PropertyValue: ""%Message%""")
        sb.AppendLine($"    Values:")
        sb.AppendLine($"     -")
        sb.AppendLine($"        Name: Message")
        sb.AppendLine($"        Value: ""/Event/EventData/Data""")
        sb.AppendLine($"        Refine: ""^(?<=).*?(?=\n)""")
        sb.AppendLine($"# Documentation:")
        sb.AppendLine($"# N/A")
        sb.AppendLine($"#")
        sb.AppendLine($"# Example Event Data:")

        ' Splitting on LF and trimming line ends removes any trailing CR, so payloads with CRLF
        ' and LF line breaks both give clean comment lines.
        For Each ln In CStr(grid.ActiveView.GetRowCellValue(rowHandle, "Payload")).Split(vbLf)
            sb.Append("# ")
            sb.AppendLine(ln.TrimEnd())
        Next

        ' The editor form is disposed when the Using block ends, so its text must be read, as
        ' below, before leaving the block.
        Using frmEdit = New frmMultilineHighlightTextBox()
        frmEdit.Text = sb.ToString()
        frmEdit.txtEditor.SetViewAs(SyntaxEditor.ucLplTextEditor.ViewAsMenu.EVTXECMD)

        frmEdit.txtEditor.editor.Document.Filename = IO.Path.Combine()
        Dim res = frmEdit.ShowDialog()

        If res = DialogResult.OK Then
            Dim dialogs = ServiceProviders.Instance.GetProvider(Of Services.UI.ICommonDialogsService)()
            ' The suggested name is channel_provider_eventId.map. Channel "Application", provider
            ' "MyProvider" and id 1000 give "Application_MyProvider_1000.map".
            Dim fName As String = String.Format("{0}_{1}_{2}.map", channel, provider, eventId)
            ' A rooted maps folder is used as it is. A relative one is resolved under the user
            ' documents folder.
            Dim initialPath As String = MyAppSettings.Options.EvtxECmdMapsFolder
            If IO.Path.IsPathRooted(initialPath) Then
                initialPath = initialPath
            Else
                initialPath = IO.Path.Combine(CommonServiceProviders.AppContext.UserDocsFolder, initialPath)
            End If
            Dim result = dialogs.ShowSaveFile(fName, "EvtxEcmd Map file (*.map)|*.map|All files (*.*)|*.*", initialPath, 0)
            ' An empty or whitespace result means the save dialog was cancelled, and nothing is
            ' written.
            If Not String.IsNullOrWhiteSpace(result) Then
                ' LoadMaps is reached through the type name, so it is shared state, not specific
                ' to this form.
                LogParser.InputFormats.EvtxECmdEventLogParser.LoadMaps = True
                IO.File.WriteAllText(result, frmEdit.txtEditor.Text)
            End If
        End If
        End Using
    End Sub

    ''' <summary>
    ''' The "Create map" item is offered only when the input type is "evtxecmd", compared without
    ''' regard to case. The grid travels in the item's Tag and the row handle is captured by the
    ''' lambda, so the click acts on the grid and row where the menu was opened.
    ''' </summary>
    Private Sub UcDatasetGridView1_CreateRowIndicatorContextMenuEvent(sender As DataGridControl, Menu As DevExpress.Utils.Menu.DXPopupMenu, rowHandle As Integer) Handles UcDatasetGridView1.CreateRowIndicatorContextMenuEvent
        If QueryOptions.InputType.Equals("evtxecmd", StringComparison.OrdinalIgnoreCase) Then
            Dim createMap = New DevExpress.Utils.Menu.DXMenuItem("Create map for this event", Sub(s As Object, e As EventArgs)
                                                                                                  Try
                                                                                                      ' s is an Object, so .tag is resolved at run time.
                                                                                                      ' Any failure while building or saving the map is
                                                                                                      ' caught here and reported.
                                                                                                      CreateMapFileForSelectedRow(CType(s.tag, DataGridControl), rowHandle)
                                                                                                  Catch ex As Exception
                                                                                                      GlobalProperties.ExceptionHandler.HandleAppException(ex)
                                                                                                  End Try
                                                                                              End Sub)
            createMap.Tag = sender
            createMap.BeginGroup = True
            Menu.Items.Add(createMap)
        End If
    End Sub

    ''' <summary>
    ''' Called from StopWork after every run. It adds two row formats keyed on
    ''' QueryOptions.EventTypeFieldName: "Errors", in pink, for Error or Critical, and "Warnings",
    ''' in light yellow, for Warning. The condition names act as markers that stop repeated calls
    ''' from adding duplicates. It returns early when there is no grid view, highlighting is off or
    ''' no field name is set. Exceptions are swallowed unless a debugger is attached, in which case
    ''' they are rethrown.
    ''' </summary>
    Private Sub SetEventLogConditionalFormatings()
        Try
            If UcDatasetGridView1?.ActiveGridView Is Nothing Then
                Return
            End If
            If Not MyAppSettings.Options.HighlightWarningsAndErrors Then
                Return
            End If
            If String.IsNullOrWhiteSpace(QueryOptions.EventTypeFieldName) Then
                Return
            End If

            Dim addFormat As Boolean = True
            ' Finding an existing "Errors" condition leaves the whole method at once, so the
            ' Warnings check below runs only on a call that has just added Errors.
            For Each format As DevExpress.XtraGrid.StyleFormatCondition In UcDatasetGridView1.ActiveGridView.FormatConditions
                If format.Name = "Errors" Then
                    addFormat = False
                    Exit Sub
                End If
            Next
            If addFormat Then
                'Highlight events with EventLevel = Error's in red
                Dim condition As New DevExpress.XtraGrid.StyleFormatCondition
                condition.ApplyToRow = True
                condition.ColumnName = QueryOptions.EventTypeFieldName
                condition.Condition = DevExpress.XtraGrid.FormatConditionEnum.Expression
                ' With an event type field named Level, the expression reads "[Level] = 'Error' or
                ' [Level] = 'Critical'", and the whole row is coloured.
                condition.Expression = $"[{QueryOptions.EventTypeFieldName}] = 'Error' or [{QueryOptions.EventTypeFieldName}] = 'Critical'"
                condition.Name = "Errors"
                condition.Appearance.ForeColor = Color.Black
                condition.Appearance.Options.UseForeColor = True
                condition.Appearance.BackColor = Color.LightPink
                condition.Appearance.Options.UseBackColor = True
                UcDatasetGridView1.ActiveGridView.FormatConditions.Add(condition)
            End If

            addFormat = True
            For Each format As DevExpress.XtraGrid.StyleFormatCondition In UcDatasetGridView1.ActiveGridView.FormatConditions
                If format.Name = "Warnings" Then
                    addFormat = False
                    Exit Sub
                End If
            Next
            If addFormat Then
                'Highlight events with EventLevel = Warning's in yellow
                Dim condition As New DevExpress.XtraGrid.StyleFormatCondition
                condition.ApplyToRow = True
                condition.ColumnName = QueryOptions.EventTypeFieldName
                ' An Equal condition with Value1 "Warning" matches only that exact cell value.
                condition.Condition = DevExpress.XtraGrid.FormatConditionEnum.Equal
                condition.Value1 = "Warning"
                condition.Name = "Warnings"
                condition.Appearance.ForeColor = Color.Black
                condition.Appearance.Options.UseForeColor = True
                condition.Appearance.BackColor = Color.LightGoldenrodYellow
                condition.Appearance.Options.UseBackColor = True
                UcDatasetGridView1.ActiveGridView.FormatConditions.Add(condition)
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then Throw
        End Try
    End Sub

    ''' <summary>
    ''' Closing cancels a run in progress. The token registration in ExecuteQuery then calls Cancel
    ''' on the SQLite command. Any exception raised by cancellation callbacks is swallowed so it
    ''' cannot keep the form from closing.
    ''' </summary>
    Private Sub frmEventLogView_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If m_CancelationTokenSource IsNot Nothing Then
                If Not m_CancelationTokenSource.IsCancellationRequested Then
                    m_CancelationTokenSource.Cancel(throwOnFirstException:=False)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Created on the first StartTutorial and reused afterwards, so later starts restart the same
    ''' guide from lesson 0.
    ''' </summary>
    Private m_StepByStepGuide As StepByStepGuide = Nothing

    Public Sub StartTutorial()
        Try
            If m_StepByStepGuide Is Nothing Then
                ' The guide calls back into SetLesson with each lesson index, and into
                ' TutorialFinished when it ends.
                m_StepByStepGuide = New StepByStepGuide(GlobalAppProperties.MainForm, "EventLogView", Sub(i As Integer) SetLesson(i), Sub() TutorialFinished(), Nothing, MyAppSettings.Options.ChangeTextSizeInPercents)
            End If
            m_StepByStepGuide.StartTutorial(0)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleWarningException("Sorry. I can't start the guide.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The index is zero-based, so cases 1 to 10 cover indexes 0 to 9. Each case selects a ribbon
    ''' page by its caption and then points the flyout at the grid, the ribbon or a group of the
    ''' selected page. The page captions must match the ribbon exactly for the lookups to find them.
    ''' </summary>
    Public Sub SetLesson(index As Integer)
        Select Case index + 1
            Case 1
                Dim ribbon = UcDatasetGridView1.Ribbon
                ribbon.SelectPage(ribbon.Pages.GetPageByText("Datasource"))
                m_StepByStepGuide.FlyoutLocation = CType(3, DevExpress.Utils.VisualEffects.GuideFlyoutLocation)
                m_StepByStepGuide.TargetElement = Me.UcDatasetGridView1
            Case 2, 3
                Dim ribbon = UcDatasetGridView1.Ribbon
                ribbon.SelectPage(ribbon.Pages.GetPageByText("Datasource"))
                m_StepByStepGuide.FlyoutLocation = CType(2, DevExpress.Utils.VisualEffects.GuideFlyoutLocation)
                m_StepByStepGuide.TargetElement = ribbon.SelectedPage.Groups(0)
            Case 4
                Dim ribbon = UcDatasetGridView1.Ribbon
                ribbon.SelectPage(ribbon.Pages.GetPageByText("Datasource"))
                m_StepByStepGuide.FlyoutLocation = CType(2, DevExpress.Utils.VisualEffects.GuideFlyoutLocation)
                m_StepByStepGuide.TargetElement = ribbon.SelectedPage.Groups(1)
            Case 5
                Dim ribbon = UcDatasetGridView1.Ribbon
                ribbon.SelectPage(ribbon.Pages.GetPageByText("Grid"))
                m_StepByStepGuide.FlyoutLocation = CType(2, DevExpress.Utils.VisualEffects.GuideFlyoutLocation)
                m_StepByStepGuide.TargetElement = Me.UcDatasetGridView1
            Case 6
                Dim ribbon = UcDatasetGridView1.Ribbon
                ribbon.SelectPage(ribbon.Pages.GetPageByText("Grid"))
                m_StepByStepGuide.FlyoutLocation = CType(2, DevExpress.Utils.VisualEffects.GuideFlyoutLocation)
                m_StepByStepGuide.TargetElement = ribbon.SelectedPage.Groups(0)
            Case 7
                Dim ribbon = UcDatasetGridView1.Ribbon
                ribbon.SelectPage(ribbon.Pages.GetPageByText("Export"))
                m_StepByStepGuide.FlyoutLocation = CType(2, DevExpress.Utils.VisualEffects.GuideFlyoutLocation)
                m_StepByStepGuide.TargetElement = ribbon.SelectedPage.Groups(0)
            Case 8
                Dim ribbon = UcDatasetGridView1.Ribbon
                ribbon.SelectPage(ribbon.Pages.GetPageByText("Dashboard"))
                m_StepByStepGuide.FlyoutLocation = CType(2, DevExpress.Utils.VisualEffects.GuideFlyoutLocation)
                m_StepByStepGuide.TargetElement = ribbon.SelectedPage.Groups(0)
            Case 9
                Dim ribbon = UcDatasetGridView1.Ribbon
                ribbon.SelectPage(ribbon.Pages.GetPageByText("Filter"))
                m_StepByStepGuide.FlyoutLocation = CType(2, DevExpress.Utils.VisualEffects.GuideFlyoutLocation)
                m_StepByStepGuide.TargetElement = ribbon
            Case 10
                Dim ribbon = UcDatasetGridView1.Ribbon
                ribbon.SelectPage(ribbon.Pages.GetPageByText("Grid"))
                m_StepByStepGuide.FlyoutLocation = CType(1, DevExpress.Utils.VisualEffects.GuideFlyoutLocation)
                m_StepByStepGuide.TargetElement = Me.UcDatasetGridView1
            Case Else
                ' Index 10 reaches Case 11 and throws, as does any index below 0.
                Throw New ArgumentOutOfRangeException("No lesson at position " & index)
        End Select
    End Sub

    Private Sub TutorialFinished()

    End Sub

    ''' <summary>
    ''' The ribbon item with id 96900, which is RibbonCommands.Reload. StartWork and StopWork switch
    ''' its caption and glyph between Abort and Reload, using the two images cached at load.
    ''' </summary>
    Private m_ReloadButton As DevExpress.XtraBars.BarItem = Nothing
    Private m_imgAbort As Drawing.Image = Nothing
    Private m_imgReload As Drawing.Image = Nothing
    ''' <summary>
    ''' Created once and reused, so the dialog keeps its edits and filter between openings.
    ''' </summary>
    Private m_frmConfiugreDataSource As frmConfiugreDataSource = Nothing
    ''' <summary>
    ''' ExecuteQuery runs this through CallOnUIThread. It shows the grid's loading panel when a grid
    ''' view exists and the global working indicator otherwise.
    ''' </summary>
    Private Sub StartWork()
        If m_ReloadButton IsNot Nothing Then
            m_ReloadButton.Caption = "Abort"
            m_ReloadButton.Glyph = m_imgAbort
        End If
        If Me.UcDatasetGridView1.ActiveGridView Is Nothing Then
            WorkingIndicator.Current.StartAnimation(Me)
        Else
            Me.UcDatasetGridView1.ActiveGridView.ShowLoadingPanel()
        End If
    End Sub

    ''' <summary>
    ''' Stops both indicators whatever StartWork showed, and reapplies the highlighting to the grid
    ''' view that now holds the results.
    ''' </summary>
    Private Sub StopWork()
        If m_ReloadButton IsNot Nothing Then
            m_ReloadButton.Caption = "Reload"
            m_ReloadButton.Glyph = m_imgReload
        End If
        Me.SetEventLogConditionalFormatings()
        WorkingIndicator.Current.StopAnimation()
        UcDatasetGridView1.ActiveGridView?.HideLoadingPanel()
    End Sub

    Private Sub frmEventLogView_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Ribbon items are generated from the RibbonCommands enum. The id lookups for 96899 and
        ' 96900 below rely on the same numbers as OpenDefaultDashboard and Reload.
        RibbonMenuHelpers.CreateRibbonButtons(UcDatasetGridView1.Ribbon, GetType(RibbonCommands), 0)

        Dim printAppearance = RibbonMenuHelpers.GetRibonItemById(UcDatasetGridView1.Ribbon, 41)
        printAppearance.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        Dim exportExcel = RibbonMenuHelpers.GetRibonItemById(UcDatasetGridView1.Ribbon, 5)
        exportExcel.Visibility = DevExpress.XtraBars.BarItemVisibility.Never

        m_ReloadButton = RibbonMenuHelpers.GetRibonItemById(UcDatasetGridView1.Ribbon, 96900)
        m_imgAbort = GlobalProperties.GlobalImages.GetImage16x16("Exit")
        m_imgReload = GlobalProperties.GlobalImages.GetImage16x16("Reload")

        If String.IsNullOrWhiteSpace(DefaultDashboardName) Then
            Dim btnOpenDefaultDashboard = RibbonMenuHelpers.GetRibonItemById(UcDatasetGridView1.Ribbon, 96899)
            btnOpenDefaultDashboard.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        End If

        ' Every ribbon click, including items not created from RibbonCommands, goes to
        ' ExecuteCommand. The async lambda catches exceptions itself, because an Async Sub cannot
        ' pass them to a caller.
        AddHandler UcDatasetGridView1.Ribbon.ItemClick, Async Sub(s, ec)
                                                            Try
                                                                Await ExecuteCommand(ec.Item, ec.Link)
                                                            Catch ex As Exception
                                                                CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
                                                            End Try
                                                        End Sub
        UcDatasetGridView1.Ribbon.SelectedPage = UcDatasetGridView1.Ribbon.Pages(0)
    End Sub

    ''' <summary>
    ''' Member values double as ribbon item ids, and ExecuteCommand parses the clicked item's Tag
    ''' back into a member. Changing a value means changing the numeric lookups in the load handler
    ''' to match.
    ''' </summary>
    Private Enum RibbonCommands
        <MenuPage(Caption:="Dashboard")>
        <MenuItem(ImageKey:="design")>
        NewDashboard = 96897
        <MenuItem(ImageKey:="open", BeginGroup:=True)>
        OpenDashboardFile = 96898
        <MenuItem(ImageKey:="dashboard")>
        OpenDefaultDashboard = 96899
        <MenuPage(Caption:="Datasource")>
        <MenuGroup("Quick query")>
        Reload = 96900
        <MenuItem(ImageKey:="filter")>
        ConfigureDatasource = 96901
        <MenuGroup("Custom query")>
        <MenuItem(ImageKey:="Scripts")>
        CustomQuery = 96902
    End Enum

    ''' <summary>
    ''' Clears the global exception stack, then parses the item's Tag case-sensitively. Tags that do
    ''' not parse are ignored. A numeric tag also parses, but a value that is not a member matches
    ''' no case. The Finally block stops the working indicator on every path, including the early
    ''' Return when the file dialog is cancelled.
    ''' </summary>
    Public Async Function ExecuteCommand(item As DevExpress.XtraBars.BarItem, link As DevExpress.XtraBars.BarItemLink) As Task
        Try
            Services.GlobalExcStackReportingException.GlobalExceptionStackService?.Exceptions.Clear()
            Dim command As RibbonCommands
            If [Enum].TryParse(Of RibbonCommands)(CStr(item.Tag), False, command) = False Then
                Exit Function
            End If
            Select Case command
                Case RibbonCommands.NewDashboard
                    WorkingIndicator.Current.StartAnimation(Me)
                    Dim frm As New frmDashboardEdit(New DevExpress.DashboardCommon.Dashboard())
                    frm.WindowState = FormWindowState.Maximized
                    frm.SetDataSet(Me.UcDatasetGridView1.DataSource)
                    frm.Text = $"{Text} Dashboard"
                    GlobalAppProperties.MyAppForms.OpenSDIForm(frm)
                Case RibbonCommands.OpenDefaultDashboard
                    WorkingIndicator.Current.StartAnimation(Me)
                    Dim frm = New frmDashboardView
                    ' A DefaultDashboardName of "Security" opens "Security.EventLogObserver" in
                    ' the user documents folder.
                    Dim fileName = IO.Path.Combine(CommonServiceProviders.AppContext.UserDocsFolder, Me.DefaultDashboardName & ".EventLogObserver")
                    frm.OpenFile(fileName)
                    frm.ucDashboardViewerEx.SetDataSet(Me.UcDatasetGridView1.DataSource)
                    frm.Text = $"{Text} Dashboard"
                    GlobalAppProperties.MyAppForms.OpenForm(frm, False, True)
                Case RibbonCommands.OpenDashboardFile
                    WorkingIndicator.Current.StartAnimation(Me)
                    Dim frm = New frmDashboardView

                    Dim dialogs = ServiceProviders.Instance.GetProvider(Of Services.UI.ICommonDialogsService)()
                    Dim fileName = dialogs.ShowOpenFile("Event Log Observer dashboard (*.EventLogObserver)|*.EventLogObserver|All files (*.*)|*.*", 0, Nothing)
                    ' On cancel, the new viewer form is never shown, and the Finally block still
                    ' stops the animation.
                    If String.IsNullOrWhiteSpace(fileName) Then
                        Return
                    End If
                    frm.OpenFile(fileName)
                    frm.ucDashboardViewerEx.SetDataSet(Me.UcDatasetGridView1.DataSource)
                    frm.Text = $"{Text} Dashboard"
                    GlobalAppProperties.MyAppForms.OpenForm(frm, False, True)
                ' While a run is active the token source exists and this button acts as Abort.
                ' Otherwise it re-runs the last successfully executed text or, if there is none
                ' yet, the default query from QueryOptions.
                Case RibbonCommands.Reload
                    If m_CancelationTokenSource IsNot Nothing Then
                        m_CancelationTokenSource.Cancel(throwOnFirstException:=False)
                    ElseIf Not String.IsNullOrWhiteSpace(m_LastQuerySucesfullyExecuted) Then
                        Await ExecuteQuery(m_LastQuerySucesfullyExecuted)
                    Else
                        Await ExecuteQuery(QueryOptions.GetQuery())
                    End If
                Case RibbonCommands.ConfigureDatasource
                    ConfigureDataSource()
                Case RibbonCommands.CustomQuery
                    OpenCustomQuery()
            End Select
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        Finally
            WorkingIndicator.Current.StopAnimation()
        End Try
    End Function

    ''' <summary>
    ''' Assigned when ExecuteQuery is about to run its batches and set back to Nothing once the run
    ''' ends. Its presence is what makes Reload act as Abort.
    ''' </summary>
    Private m_CancelationTokenSource As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Holds the preprocessed text of the last run that completed without batch errors. It is empty
    ''' until such a run happens.
    ''' </summary>
    Private m_LastQuerySucesfullyExecuted As String = ""

    ''' <summary>
    ''' The first call creates the dialog and seeds it with the data source path, limit, offset,
    ''' this form's QueryOptions and a filter built from the current data. An active grid filter can
    ''' be merged into the dialog's filter. On OK, QueryOptions is replaced and a script is built
    ''' from the virtual table statement plus the dialog's SQL, which is then either opened in the
    ''' custom query editor or run directly.
    ''' </summary>
    Private Async Sub ConfigureDataSource()
        If m_frmConfiugreDataSource Is Nothing Then
            m_frmConfiugreDataSource = New frmConfiugreDataSource
            m_frmConfiugreDataSource.txtStreamProperties.EditValue = QueryOptions.DataSourcePath
            m_frmConfiugreDataSource.QueryOptions = QueryOptions
            m_frmConfiugreDataSource.txtLimit.EditValue = QueryOptions.Limit
            m_frmConfiugreDataSource.txtOffset.EditValue = QueryOptions.Offset
            m_frmConfiugreDataSource.SetDatasourceFilter(CType(UcDatasetGridView1.DataSource, DataSet))
        End If

        If Not String.IsNullOrEmpty(UcDatasetGridView1.ActiveGridView?.ActiveFilterString) Then
            If GlobalAppProperties.MessageBoxes.ShowConfirm("Do you want to set the active grid filter as a data source filter?", "") Then
                If String.IsNullOrEmpty(m_frmConfiugreDataSource.FilterEditorControl1.FilterString) Then
                    m_frmConfiugreDataSource.FilterEditorControl1.FilterString = UcDatasetGridView1.ActiveGridView?.ActiveFilterString
                Else
                    ' Both filters are kept and joined with AND. Grid filter "[Level] = 'Error'"
                    ' and dialog filter "[EventId] = 10" give "([Level] = 'Error')", a line break,
                    ' " AND ", a line break, then "[EventId] = 10".
                    Dim sb = New System.Text.StringBuilder
                    sb.Append("(")
                    sb.Append(UcDatasetGridView1.ActiveGridView.ActiveFilterString)
                    sb.AppendLine(")")
                    sb.AppendLine(" AND ")
                    sb.Append(m_frmConfiugreDataSource.FilterEditorControl1.FilterString)
                    m_frmConfiugreDataSource.FilterEditorControl1.FilterString = sb.ToString


                End If
            End If

        End If

        If m_frmConfiugreDataSource.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
            Dim sb = New System.Text.StringBuilder
            QueryOptions = m_frmConfiugreDataSource.QueryOptions
            sb.AppendLine("-- Initialize")
            sb.AppendLine(QueryOptions.GetCreateVirtualTableStatement())
            sb.AppendLine()
            sb.AppendLine("-- Select data")
            sb.AppendLine(m_frmConfiugreDataSource.Sql)

            If m_frmConfiugreDataSource.OpenSqlEditor Then
                OpenCustomQuery(sb.ToString())
            Else
                Await ExecuteQuery(sb.ToString())
            End If
        End If

    End Sub

    ''' <summary>
    ''' Blank input returns Nothing without touching the UI. Otherwise the result is the text of all
    ''' batch errors, or an empty string when every batch succeeded. A failure outside the batch
    ''' loop, such as a script compile error, is reported through the exception handler and still
    ''' returns an empty string. OpenCustomQuery uses this value to decide whether to show the
    ''' editor again.
    ''' </summary>
    Public Async Function ExecuteQuery(qry As String) As Task(Of String)
        If String.IsNullOrWhiteSpace(qry) Then
            Return Nothing
        End If

        Dim dsResult As New DataSet()
        Dim startAt As DateTime = DateTime.Now
        Dim summary As New StringBuilder()
        Dim errors As New StringBuilder()
        Dim completed As Boolean = False
        Try
            ExtensionsUI.CallOnUIThread(Me.UcDatasetGridView1, AddressOf StartWork)

            GlobalAppProperties.MainForm?.Output.AppendHighlightLine(String.Format("========== Command execution started: {0:d} {0:T}. ==========", startAt))
            GlobalAppProperties.MainForm?.Output.AppendDebugLine(qry)
            ' Preprocessing sits inside the Try, so a script that fails to compile is reported by
            ' the catch below, and StopWork still runs in the Finally.
            qry = PreProcessQuery(qry) '<-- this can be expensive function.

            dsResult = New DataSet("QueryResults")
            Dim errTables As New List(Of DataTable)

            ' Each split item supplies the batch text, the separator that preceded it
            ' (OperationType), a target table name, its end line in the script and its command
            ' properties.
            Dim qrys = DataSourceClasses.QueryHelpers.SplitQuery(qry)
            If qrys.Count > 1 Then
                summary.AppendLine("Executing multiple queries in a single command.")
            End If
            Dim batchCount = 1
            Dim totalRowsWritten As Long = 0
            Dim totalColumnsWritten As Integer = 0
            m_CancelationTokenSource = New Threading.CancellationTokenSource()
            ' One in-memory database serves the whole run, so tables created by an earlier batch,
            ' such as the virtual table from an "-- Initialize" section, are visible to later
            ' batches. All of it is discarded when the connection is disposed.
            Using conn As New SQLite.SQLiteConnection("Data Source=:memory:;Version=3;New=True;")
                conn.Open()
                For Each t In qrys
                    ' Cancellation is checked between batches. The remaining batches are skipped,
                    ' but the results gathered so far are still shown.
                    If m_CancelationTokenSource.IsCancellationRequested Then
                        Exit For
                    End If
                    Dim batchStartedAt = Now
                    Dim rowsWritten As Long = 0
                    Dim columnCount As Integer = 0

                    Try
                        If qrys.Count > 1 Then
                            summary.AppendLine(String.Format("----- COMMAND {0} EXECUTION STARTED: {1:d} {1:T}. -----", batchCount, batchStartedAt))
                            summary.AppendLine(t.Query.Trim())
                        End If
                        Dim ds As New DataSet()
                        Try
                            ' Fill runs on the thread pool to keep the window responsive. The
                            ' token registration calls Cancel on the command, and the resulting
                            ' abort exception is caught below as a warning, not a batch error, so
                            ' rows already read are still used.
                            Await Task.Run(Sub()
                                               Using sqlCmd As SQLite.SQLiteCommand = conn.CreateCommand()
                                                   sqlCmd.CommandText = t.Query

                                                   Using reg = m_CancelationTokenSource.Token.Register(Sub()
                                                                                                           sqlCmd.Cancel()
                                                                                                       End Sub)

                                                       Using da As New SQLite.SQLiteDataAdapter(sqlCmd)
                                                           ' With Upsert and AcceptChangesDuringFill, the
                                                           ' loaded rows arrive in the Unchanged state.
                                                           da.FillLoadOption = System.Data.LoadOption.Upsert
                                                           da.AcceptChangesDuringFill = True
                                                           da.Fill(ds)
                                                       End Using
                                                   End Using
                                               End Using
                                           End Sub)
                        Catch sqlEx As SQLite.SQLiteException When sqlEx.Message.IndexOf("Execution was aborted by the user") >= 0
                            summary.AppendLine(String.Format("SQL operation aborted: {0}", sqlEx.Message))
                            GlobalAppProperties.MainForm?.Output.AppendWarningLine("Data reading operation was aborted by the user")
                        End Try

                        ' Rows and columns are summed over every table the batch returned.
                        For Each dt As DataTable In ds.Tables
                            rowsWritten += dt.Rows.Count
                            columnCount += dt.Columns.Count
                        Next

                        summary.AppendLine(t.OperationType.ToString("G"))

                        ' Batches with no tables, or with one table that has no columns, such as
                        ' CREATE or INSERT statements, add nothing to the result. Continue For
                        ' also skips the finished line and the counter updates below, so
                        ' batchCount advances only for batches that return data or fail.
                        If ds?.Tables?.Count = 0 OrElse ds?.Tables?.Count = 1 AndAlso ds?.Tables(0).Columns.Count = 0 Then
                            Continue For
                        End If
                        dsResult.BeginInit()
                        Dim dtAggregateResult As DataTable = Nothing
                        ' The first batch that returns data supplies the initial tables. Each
                        ' later batch is combined with the last table in dsResult that is not an
                        ' error table, according to the separator that precedes it.
                        Dim dtLastData As DataTable = dsResult.Tables.Cast(Of DataTable)().LastOrDefault(Function(x) Not errTables.Contains(x))
                        If dtLastData IsNot Nothing Then
                            dtAggregateResult = dtLastData
                        Else
                            Utilities.DataSetHelpers.MoveTablesToDataSet(dsResult, ds, t.TableName)
                        End If

                        If dtAggregateResult IsNot Nothing Then
                            ' Union and UnionAll add each incoming table to the result and merge
                            ' its rows into the aggregate, ignoring the returned table. ExceptAll
                            ' and IntersectAll replace the aggregate with the computed table.
                            ' Except and Intersect add the computed table while the aggregate
                            ' stays. Any other separator adds the batch's tables as separate
                            ' results.
                            Select Case t.OperationType
                                Case DataSourceClasses.QueryHelpers.QuerySplittersEnum.Union, DataSourceClasses.QueryHelpers.QuerySplittersEnum.UnionAll,
                                        DataSourceClasses.QueryHelpers.QuerySplittersEnum.Except, DataSourceClasses.QueryHelpers.QuerySplittersEnum.ExceptAll,
                                        DataSourceClasses.QueryHelpers.QuerySplittersEnum.Intersect, DataSourceClasses.QueryHelpers.QuerySplittersEnum.IntersectAll
                                    ' The tables are copied to a list first, so the loop does not
                                    ' enumerate ds.Tables while MoveTablesToDataSet changes the
                                    ' table collections.
                                    Dim allTables = New List(Of DataTable)
                                    For Each tt As DataTable In ds.Tables
                                        allTables.Add(tt)
                                    Next
                                    For Each tt In allTables

                                        If t.OperationType = DataSourceClasses.QueryHelpers.QuerySplittersEnum.Union OrElse t.OperationType = DataSourceClasses.QueryHelpers.QuerySplittersEnum.UnionAll Then
                                            Utilities.DataSetHelpers.MoveTablesToDataSet(dsResult, tt, t.TableName)
                                            DataSourceClasses.QueryHelpers.ProcessTableOperation(dtAggregateResult, tt, t.OperationType)
                                        ElseIf t.OperationType = DataSourceClasses.QueryHelpers.QuerySplittersEnum.ExceptAll OrElse t.OperationType = DataSourceClasses.QueryHelpers.QuerySplittersEnum.IntersectAll Then
                                            Dim dtTmp = DataSourceClasses.QueryHelpers.ProcessTableOperation(dtAggregateResult, tt, t.OperationType)
                                            Utilities.DataSetHelpers.MoveTablesToDataSet(dsResult, dtTmp, t.TableName)
                                            ' Removing the old aggregate leaves the computed table
                                            ' as the last non-error table, so the next batch
                                            ' combines with it.
                                            dsResult.Tables.Remove(dtAggregateResult)
                                            dtAggregateResult = dtTmp
                                        Else
                                            Dim dtTmp = DataSourceClasses.QueryHelpers.ProcessTableOperation(dtAggregateResult, tt, t.OperationType)
                                            Utilities.DataSetHelpers.MoveTablesToDataSet(dsResult, dtTmp, t.TableName)
                                        End If

                                    Next
                                Case Else
                                    Utilities.DataSetHelpers.MoveTablesToDataSet(dsResult, ds, t.TableName)
                            End Select
                        End If

                        ' ds belongs to this batch only. Accepting and clearing it releases its
                        ' rows before the next batch.
                        ds.AcceptChanges()
                        ds.Clear()
                    Catch exc As Exception
                        errors.AppendLine($"Error in batch {batchCount}: {GetErrorMessage(exc)}")
                        summary.AppendLine("COMMAND EXECUTION  ERROR: " & GetErrorMessage(exc))
                        Dim dt = New DataTable("COMMAND EXECUTION ERROR ON BATCH " & batchCount.ToString & " " & t.TableName)
                        dt.Columns.Add("Message")
                        dt.Columns.Add("Query")
                        dt.Columns.Add("QueryIndex", GetType(Integer))
                        dt.Columns.Add("ScriptLineNo", GetType(Integer))
                        dt.Columns.Add("BatchSeparator")
                        dt.Columns.Add("TableName")
                        dt.Columns.Add("CommandProperties")
                        dt.Columns.Add("ExceptionTime", GetType(DateTime))
                        dt.Columns.Add("Exception")
                        Dim r = dt.NewRow()
                        r("Message") = GetErrorMessage(exc) & vbCrLf & "To find more details on this error, you can also check the output window (debug log)."
                        r("Query") = t.Query
                        r("QueryIndex") = batchCount.ToString()
                        r("ScriptLineNo") = t.SplitEndLineNo - 1
                        ' Left null when the separator's numeric value is not positive.
                        r("BatchSeparator") = If(CInt(t.OperationType) > 0, t.OperationType.ToString("G"), Nothing)
                        r("TableName") = t.TableName
                        r("CommandProperties") = t.LplProps
                        r("ExceptionTime") = DateTime.Now
                        ' The full exception text, including the stack, is shown only when the
                        ' DebugMode preference is set. Otherwise only the type name and the
                        ' cleaned message are shown.
                        r("Exception") = If(MyAppSettings.CheckPreferencesFlags(MyAppSettings.PreferencesEnum.DebugMode), exc.ToString(), $"{exc.GetType().FullName}: {GetErrorMessage(exc)}")
                        dt.Rows.Add(r)
                        Utilities.DataSetHelpers.MoveTablesToDataSet(dsResult, dt, Nothing)
                        errTables.Add(dt)
                    End Try
                    ' The elapsed TimeSpan is cut to its first eight characters, so
                    ' 00:01:05.1234567 prints as "00:01:05".
                    summary.AppendLine(String.Format("----- COMMAND {0} EXECUTION FINISHED: {1:d} {1:T}. {2} -----", batchCount, DateTime.Now, "Total: Output records: " & rowsWritten.ToString("#,##0") & ", Time: " & DateTime.Now.Subtract(batchStartedAt).ToString().Substring(0, 8)))
                    batchCount += 1
                    totalRowsWritten += rowsWritten
                    totalColumnsWritten += columnCount
                Next
            End Using

            LogHelper.Log.Debug(summary.ToString.Trim())
            GlobalAppProperties.MainForm?.Output.AppendDebugLine($"Output log: {summary.ToString.Trim()}")
            If errors.Length > 0 Then
                GlobalAppProperties.MainForm?.Output.AppendErrorLine($"ERROR: There were errors executing queries): {errors}.")
            End If
            Dim message As String = String.Format("Total: Output records: {0}, Output columns: {1}, Time: {2}", totalRowsWritten.ToString("#,##0"), totalColumnsWritten, DateTime.Now.Subtract(startAt).ToString().Substring(0, 8))
            Dim finishedLine As String = String.Format("========== Command execution {2}: {0:d} {0:T}. {1}. ==========", DateTime.Now, message, If(errors.Length > 0, "finished WITH ERRORS", "finished"))
            GlobalAppProperties.MainForm?.Output.AppendHighlightLine(finishedLine & vbCrLf)
            ' The combined DataSet is bound to the grid only after all batches finish. Awaited
            ' work resumes on the caller's context, so when a run is started from the UI thread,
            ' as the ribbon and editor paths do, this assignment happens on it.
            dsResult.AcceptChanges()
            dsResult.EndInit()
            Me.UcDatasetGridView1.DataSource = dsResult
            completed = True
        Catch COMex As System.Runtime.InteropServices.COMException When COMex.Message.Contains("Exception has been thrown by the target of an invocation. [Exception occurred.]")
            Dim exc = New Exception(GetErrorMessage(COMex).Replace("Exception has been thrown by the target of an invocation. [Exception occurred.]", ""), COMex)
            LogHelper.Log.Error("WebServer: Error while executing the query: " & GetErrorMessage(COMex), exc)
            GlobalAppProperties.MainForm?.Output.AppendErrorLine("ERROR: " & GetErrorMessage(exc))
        Catch ex As Exception
            LogHelper.Log.Error("WebServer: Error while executing the query: " & GetErrorMessage(ex), ex)
            GlobalAppProperties.MainForm?.Output.AppendErrorLine("ERROR: " & GetErrorMessage(ex))
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        Finally
            ExtensionsUI.CallOnUIThread(Me.UcDatasetGridView1, AddressOf StopWork)
        End Try
        ' Cleared after the Finally block, so the Reload button goes back to re-running rather
        ' than aborting.
        m_CancelationTokenSource = Nothing
        ' qry holds the preprocessed text at this point. Reload therefore re-runs the output of
        ' the scripts and define substitutions and does not evaluate them again. Only a run with
        ' no batch errors that also completed is stored.
        If completed AndAlso errors.Length = 0 Then m_LastQuerySucesfullyExecuted = qry
        Return errors.ToString()

    End Function

    Public Async Sub OpenCustomQuery()
        OpenCustomQuery("")
    End Sub

    ''' <summary>
    ''' Created once and kept, so the editor's text survives between openings.
    ''' </summary>
    Dim m_frmCustomQuery As LplTextEditor.frmMultilineHighlightTextBox = Nothing
    ''' <summary>
    ''' The first call prefills the editor with the default query. A non-blank argument replaces the
    ''' text. OK and No both run the query. Any other result restores the text from before the
    ''' dialog and stops. If a run returns error text, the errors are shown and the editor opens
    ''' again with the edited text. A script whose second batch fails shows "Error in batch 2: ..."
    ''' and reopens.
    ''' </summary>
    Public Async Sub OpenCustomQuery(query As String)
        If m_frmCustomQuery Is Nothing Then
            m_frmCustomQuery = New LplTextEditor.frmMultilineHighlightTextBox
            m_frmCustomQuery.Text = Me.QueryOptions.GetQuery()
            m_frmCustomQuery.ReadOnly = False
            m_frmCustomQuery.StartPosition = FormStartPosition.CenterParent
            m_frmCustomQuery.txtEditor.SetViewAs(LplTextEditor.SyntaxEditor.ucLplTextEditor.ViewAsMenu.SQL)
            m_frmCustomQuery.btnOk.Text = "Run query"
        End If
        If Not String.IsNullOrWhiteSpace(query) Then
            m_frmCustomQuery.Text = query
        End If
        Do
            Try
                WorkingIndicator.Current.StopAnimation()
                Dim beforeRun As String = m_frmCustomQuery.Text
                Dim res = HelpersUI.ShowDialog(m_frmCustomQuery, Me)
                Select Case res
                    Case DialogResult.OK, DialogResult.No
                    Case Else
                        ' The pre-dialog text is restored through the undo-aware setter, so the
                        ' user can still undo back to the discarded edit.
                        m_frmCustomQuery.txtEditor.SetTextWithUndo(beforeRun)
                        Exit Do
                End Select

                ' Both Nothing (blank text) and an empty string (no batch errors) end the loop.
                Dim exc = Await ExecuteQuery(m_frmCustomQuery.Text)
                If exc Is Nothing OrElse exc.Length = 0 Then
                    Exit Do
                End If
                GlobalAppProperties.MessageBoxes.ShowError(exc, "Error executing the query")
            Catch ex As Exception
                CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Works like OpenCustomQuery, but always loads the given file into the editor, replacing its
    ''' text, before showing the dialog. The same run, show-errors and reopen loop follows.
    ''' </summary>
    Public Async Sub OpenCustomQueryFile(fName As String)
        If m_frmCustomQuery Is Nothing Then
            m_frmCustomQuery = New LplTextEditor.frmMultilineHighlightTextBox
            m_frmCustomQuery.Text = Me.QueryOptions.GetQuery()
            m_frmCustomQuery.ReadOnly = False
            m_frmCustomQuery.StartPosition = FormStartPosition.CenterParent
            m_frmCustomQuery.txtEditor.SetViewAs(LplTextEditor.SyntaxEditor.ucLplTextEditor.ViewAsMenu.SQL)
            m_frmCustomQuery.btnOk.Text = "Run query"
        End If
        m_frmCustomQuery.OpenFile(fName, 1, 100000)
        Do
            Try
                WorkingIndicator.Current.StopAnimation()
                Dim beforeRun As String = m_frmCustomQuery.Text
                Dim res = HelpersUI.ShowDialog(m_frmCustomQuery, Me)
                Select Case res
                    Case DialogResult.OK, DialogResult.No
                    Case Else
                        m_frmCustomQuery.txtEditor.SetTextWithUndo(beforeRun)
                        Exit Do
                End Select

                Dim exc = Await ExecuteQuery(m_frmCustomQuery.Text)
                If exc Is Nothing OrElse exc.Length = 0 Then
                    Exit Do
                End If
                GlobalAppProperties.MessageBoxes.ShowError(exc, "Error executing the query")
            Catch ex As Exception
                CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
            End Try
        Loop
    End Sub

End Class
