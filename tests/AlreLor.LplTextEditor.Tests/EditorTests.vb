' Drives the query editor window in process: each test gets a fresh window, shown by the
' constructor, and a fresh temp folder, and Dispose removes both. Common services are registered
' once for the class through a shared field initialiser. The helpers stand in for the keyboard by
' calling the editor's protected handlers (OnKeyDown, OnKeyPress, WndProc, ProcessCmdKey) through
' reflection. They then pump the message loop so that deferred colouring and completion lists
' appear. Tests set the language with SetViewAs, put text in through the form's Text, and read
' tokens, lists, caret and language keys back from the editor underneath.
Imports System.Reflection
Imports ActiproSoftware.SyntaxEditor
Imports AlreLor.LplTextEditor
Imports AlreLor.LplTextEditor.SyntaxEditor
Imports AlreLor.LplTextEditor.SyntaxEditor.Languages

''' <summary>
''' The query editor window as the program opens it (frmMultilineHighlightTextBox), with the
''' services the program registers. Every test builds its own window and files.
''' </summary>
Public Class EditorTests
    Implements IDisposable

    ''' <summary>
    ''' Initialised once, before the first instance is built, so registration happens a single time
    ''' however many tests run.
    ''' </summary>
    Private Shared ReadOnly ServicesRegistered As Boolean = RegisterServices()
    Private ReadOnly _form As frmMultilineHighlightTextBox
    ''' <summary>
    ''' A new GUID-named folder for each test instance keeps the tests' files apart.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "lpltests-" & Guid.NewGuid().ToString("N"))

    Private Shared Function RegisterServices() As Boolean
        AlreLor.WinForms.ServiceHelpers.RegisterCommonWinFormsServices("LplTextEditorTests")
        Return True
    End Function

    Public Sub New()
        ' Reading the field here makes every test depend on the registration having run.
        Assert.True(ServicesRegistered)
        Directory.CreateDirectory(_dir)
        _form = New frmMultilineHighlightTextBox()
        ' Shown and pumped once, so handles exist before the tests send input or paint.
        _form.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _form.Dispose()
        ' The recursive delete also removes the files and subfolders that the tests created.
        Directory.Delete(_dir, True)
    End Sub

    Private ReadOnly Property Editor As ActiproSoftware.SyntaxEditor.SyntaxEditor
        Get
            Return _form.txtEditor.editor
        End Get
    End Property

    Private Function TokensOf(text As String) As List(Of Tuple(Of String, String))
        ' Pairs each token of the current document with its text, so tests can assert on (key,
        ' text) tuples.
        Return Editor.Document.Tokens.Cast(Of IToken).Select(Function(t) Tuple.Create(t.Key, Editor.Document.GetTokenText(t))).ToList()
    End Function

    ''' <summary>Types text at the caret and presses Ctrl+Space, as the user does.</summary>
    Private Sub TypeAndCompleteWord(text As String)
        ' Moving the caret to the end first makes the text always append, and completion then
        ' looks at the word just typed.
        Editor.Caret.Offset = Editor.Document.Length
        Editor.SelectedView.ReplaceSelectedText(DocumentModificationType.Typing, text)
        ' OnKeyDown is protected, so it is called through reflection with Ctrl+Space, the
        ' completion key.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Editor, {New KeyEventArgs(Keys.Control Or Keys.Space)})
    End Sub

    ''' <summary>Sends characters to the editor as the keyboard does (ChrW(8) is Backspace), then waits for the colours.</summary>
    Private Sub TypeKeys(keys As String)
        For Each c In keys
            ' Each character goes to the editor's RichTextBox WndProc with the character code as
            ' wParam, the way a keystroke arrives.
            GetType(RichTextBox).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Editor, {Message.Create(Editor.Handle, &H102, New IntPtr(AscW(c)), IntPtr.Zero)})
        Next
        ' Colouring follows the input, so events are pumped for 400 ms before returning;
        ' TypeKeys("") is used only for this wait.
        Dim until = DateTime.Now.AddMilliseconds(400)
        While DateTime.Now < until
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>Paints the editor and tells whether the keyword colour shows on the line.</summary>
    Private Function KeywordColourShowsOnLine(line As Integer) As Boolean
        Using bmp As New Drawing.Bitmap(Editor.Width, Editor.Height)
            Editor.DrawToBitmap(bmp, New Drawing.Rectangle(Drawing.Point.Empty, bmp.Size))
            ' The pixel row where the line starts, taken from the position of its first character.
            Dim top = Editor.GetPositionFromCharIndex(Editor.GetFirstCharIndexFromLine(line)).Y
            ' True when any pixel in the band one font height tall below that row is exactly
            ' Color.Blue; any other shade does not count.
            Return Enumerable.Range(0, bmp.Width).Any(Function(x) Enumerable.Range(top, Editor.Font.Height).Any(Function(y) bmp.GetPixel(x, y).ToArgb() = Drawing.Color.Blue.ToArgb()))
        End Using
    End Function

    Private Function MemberListTexts() As List(Of String)
        ' The texts of the open member list items, in list order.
        Return Editor.IntelliPrompt.MemberList.Cast(Of IntelliPromptMemberListItem).Select(Function(i) i.Text).ToList()
    End Function

    <Fact>
    Public Sub QueryIsHighlightedWithKeywordStringAndCommentTokens()
        _form.txtEditor.SetViewAs(ucLplTextEditor.ViewAsMenu.LogParserLizardSQL)
        _form.Text = "SELECT COUNT(*) FROM 'C:\logs\app.log' -- all lines" & vbLf & "WHERE Message LIKE 'err%' /* errors */"
        Dim tokens = TokensOf(_form.Text)

        Assert.IsType(Of LogParserSqlDynamicSyntaxLanguage)(Editor.Document.Language)
        Assert.Contains(Tuple.Create("ReservedWordToken", "SELECT"), tokens)
        Assert.Contains(Tuple.Create("ReservedWordToken", "WHERE"), tokens)
        Assert.Contains(Tuple.Create("FunctionToken", "COUNT"), tokens)
        ' The quoted path is a token of its own without its quotes, and strings and comments are
        ' likewise split from their delimiters.
        Assert.Contains(Tuple.Create("FilePathToken", "C:\logs\app.log"), tokens)
        Assert.Contains(Tuple.Create("StringDefaultToken", "err%"), tokens)
        Assert.Contains(Tuple.Create("CommentDefaultToken", " all lines"), tokens)
        Assert.Contains(Tuple.Create("MultiLineCommentDefaultToken", " errors "), tokens)
        ' A keyword inside a string or a comment stays text.
        _form.Text = "'select' -- from"
        Assert.DoesNotContain(TokensOf(_form.Text), Function(t) t.Item1 = "ReservedWordToken")
    End Sub

    <Fact>
    Public Sub CompletionListsSqliteFunctionsAndTheEngineFunctions()
        _form.txtEditor.SetViewAs(ucLplTextEditor.ViewAsMenu.SQLite)
        ' The completion table holds SQLite functions, engine functions such as the rx_ ones, and
        ' keywords; they are lowered here because the case varies.
        Dim table = DirectCast(Editor.Document.Language, SqlLikeDynamicSyntaxLanguageBase).CodeComletionTable
        Dim keywords = table.Rows.Cast(Of DataRow).Select(Function(r) r("Keyword").ToString().ToLower()).ToList()
        Assert.Contains("substr", keywords)
        Assert.Contains("rx_is_match", keywords)
        Assert.Contains("select", keywords)

        ' Ctrl+Space after a partial name offers the functions that start with it.
        _form.Text = "SELECT "
        ' "subs" matches two entries, so the list opens rather than completing.
        TypeAndCompleteWord("subs")
        Assert.True(Editor.IntelliPrompt.MemberList.Visible)
        Assert.Contains("substr", MemberListTexts())
        Assert.Contains("substring", MemberListTexts())
        ' The list is closed so that the next Ctrl+Space opens a fresh one.
        Editor.IntelliPrompt.MemberList.Abort()
        _form.Text = "SELECT "
        TypeAndCompleteWord("rx_")
        Assert.True(Editor.IntelliPrompt.MemberList.Visible)
        Assert.Contains("rx_is_match", MemberListTexts())
        Assert.Contains("rx_replace", MemberListTexts())
    End Sub

    <Fact>
    Public Sub QueryCompletionOffersKeywordsAndEngineFunctions()
        _form.txtEditor.SetViewAs(ucLplTextEditor.ViewAsMenu.GoogleBigQuery)
        _form.txtEditor.SetViewAs(ucLplTextEditor.ViewAsMenu.LogParserLizardSQL)
        _form.Text = "SELECT EXTRACT_FILE"
        ' Empty text only presses Ctrl+Space after the partial word already in the document.
        TypeAndCompleteWord("")
        ' The only match replaces the typed word. The table is the query language's even after the
        ' BigQuery view (same definition, other table) was opened first.
        Assert.Equal("SELECT extract_filename", _form.Text)

        _form.Text = "SELECT * FROM System WHERE "
        ' Upper-case RX_ still matches lower-case function names, and the list also holds keywords
        ' and input format names.
        TypeAndCompleteWord("RX_")
        Assert.True(Editor.IntelliPrompt.MemberList.Visible)
        Assert.Contains("rx_is_match", MemberListTexts())
        Assert.Contains("SELECT", MemberListTexts())
        Assert.Contains("EVTXECMD", MemberListTexts())
    End Sub

    <Fact>
    Public Sub QuickInfoDescribesANumber()
        _form.txtEditor.SetViewAs(ucLplTextEditor.ViewAsMenu.LogParserLizardSQL)
        _form.Text = "SELECT 255"
        Editor.Caret.Offset = Editor.Document.Length
        Dim ctrlI As Message = Message.Create(Editor.Handle, &H100, New IntPtr(Keys.I), IntPtr.Zero)
        GetType(ActiproSoftware.SyntaxEditor.SyntaxEditor).GetMethod("ProcessCmdKey", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Editor, {ctrlI, Keys.Control Or Keys.I})
        Assert.True(Editor.IntelliPrompt.QuickInfo.Visible)
    End Sub

    <Fact>
    Public Sub CompletionListsTheFilesOfATypedPath()
        File.WriteAllText(Path.Combine(_dir, "alpha.log"), "a")
        File.WriteAllText(Path.Combine(_dir, "beta.log"), "b")
        Directory.CreateDirectory(Path.Combine(_dir, "archive"))
        _form.txtEditor.SetViewAs(ucLplTextEditor.ViewAsMenu.LogParserLizardSQL)

        _form.Text = "SELECT * FROM '"
        ' A path ending in a slash lists that folder's files and subfolders; they are sorted here
        ' because list order is not checked.
        TypeAndCompleteWord(_dir & "/")
        Assert.True(Editor.IntelliPrompt.MemberList.Visible)
        Assert.Equal({"alpha.log", "archive", "beta.log"}, MemberListTexts().OrderBy(Function(s) s).ToArray())

        Editor.IntelliPrompt.MemberList.Abort()
        _form.Text = "SELECT * FROM '"
        ' A prefix with a single match is completed in place.
        TypeAndCompleteWord(_dir & "/be")
        Assert.Equal("SELECT * FROM '" & _dir & "/beta.log", _form.Text)
    End Sub

    <Fact>
    Public Sub TypedSlashInAQuotedPathListsItsFiles()
        File.WriteAllText(Path.Combine(_dir, "alpha.log"), "a")
        ' Both SQL views must open the file list on a typed slash.
        For Each view In {ucLplTextEditor.ViewAsMenu.SQL, ucLplTextEditor.ViewAsMenu.LogParserLizardSQL}
            _form.txtEditor.SetViewAs(view)
            _form.Text = "SELECT * FROM '" & _dir
            Editor.Caret.Offset = Editor.Document.Length
            Editor.SelectedView.ReplaceSelectedText(DocumentModificationType.Typing, "/")
            ' Only the key press is sent, with no Ctrl+Space, so the slash itself has to open the
            ' list.
            GetType(Control).GetMethod("OnKeyPress", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Editor, {New KeyPressEventArgs("/"c)})
            Application.DoEvents()
            Assert.True(Editor.IntelliPrompt.MemberList.Visible, view.ToString())
            ' Only alpha.log appears, since this test's folder holds nothing else.
            Assert.Equal({"alpha.log"}, MemberListTexts())
            Editor.IntelliPrompt.MemberList.Abort()
        Next
    End Sub

    <Fact>
    Public Sub TypingBackspaceAndReplaceAllKeepTheQueryPaintedAndColoured()
        _form.txtEditor.SetViewAs(ucLplTextEditor.ViewAsMenu.SQL)
        _form.Text = "SELECT * FROM logs" & vbLf
        Editor.Caret.Offset = Editor.Document.Length
        ' The three backspaces below then remove "x", the space and "8", leaving "SELECT " on the
        ' second line.
        TypeKeys("SELECT 8 x")
        For i = 1 To 3
            TypeKeys(ChrW(8))
        Next
        Assert.Equal("SELECT * FROM logs" & vbLf & "SELECT ", _form.Text)
        ' Line indexes are zero-based, so 1 is the second line, whose SELECT must still be painted
        ' in the keyword colour after the edits.
        Assert.True(KeywordColourShowsOnLine(1))
        Editor.SelectedView.FindReplace.ReplaceAll(New FindReplaceOptions With {.FindText = "logs", .ReplaceText = "t"})
        ' Empty keys only wait for the colouring after ReplaceAll.
        TypeKeys("")
        Assert.True(KeywordColourShowsOnLine(0))
    End Sub

    <Fact>
    Public Sub FindAndReplaceReplacesTheFoundText()
        _form.Text = "SELECT a FROM x" & vbLf & "SELECT b FROM x"
        Dim options As New FindReplaceOptions With {.FindText = "FROM x", .ReplaceText = "FROM y"}
        Using frm As New FindReplaceForm(Editor, options)
            frm.Show()
            Dim buttons = frm.Controls.OfType(Of DevExpress.XtraEditors.SimpleButton)().ToList()
            buttons.First(Function(b) b.Text = "&Find Next").PerformClick()
            Assert.Equal("FROM x", Editor.SelectedView.SelectedText)
            ' Offset 9 is the length of "SELECT a ", where the first match starts.
            Assert.Equal(9, Editor.SelectedView.Selection.StartOffset)
            buttons.First(Function(b) b.Text = "&Replace").PerformClick()
            Assert.Equal("SELECT a FROM y" & vbLf & "SELECT b FROM x", _form.Text)
            ' After a replacement the next match is selected.
            Assert.Equal("FROM x", Editor.SelectedView.SelectedText)
        End Using
    End Sub

    <Fact>
    Public Sub GoToLineMovesTheCaretToTheLine()
        _form.Text = String.Join(vbLf, Enumerable.Range(1, 10).Select(Function(i) "line " & i))
        Using frm As New GoToLineForm(Editor)
            frm.Show()
            ' The maximum equals the document's 10 lines.
            Assert.Equal(10D, frm.numLineNumber.Maximum)
            frm.numLineNumber.Value = 7
            frm.btnOk.PerformClick()
            Assert.Equal(DialogResult.OK, frm.DialogResult)
        End Using
        Assert.Equal(6, Editor.Caret.DocumentPosition.Line)
        Assert.Equal(Editor.Document.Lines(6).StartOffset, Editor.Caret.Offset)
    End Sub

    <Fact>
    Public Sub OpenFileStopsAtTheLineLimitAndPicksTheView()
        Dim logFile = Path.Combine(_dir, "app.log")
        ' Fifty lines, each starting with a date; i Mod 9 + 1 keeps the day a single digit.
        File.WriteAllLines(logFile, Enumerable.Range(1, 50).Select(Function(i) "2024-01-0" & (i Mod 9 + 1) & " INFO line" & i))
        ' 1 is the line to go to and 10 the line limit, so the 50-line file is cut short.
        _form.OpenFile(logFile, 1, 10)
        Assert.True(_form.txtEditor.FileTruncated)
        Assert.Contains("line10" & Environment.NewLine, _form.Text)
        Assert.DoesNotContain("line12", _form.Text)
        ' Lines that start with dates pick the log highlighter, and the document keeps the file
        ' name.
        Assert.Equal("LogFileHighlighter", Editor.Document.Language.Key)
        Assert.Equal(logFile, Editor.Document.Filename)

        Dim sqlFile = Path.Combine(_dir, "q.sql")
        File.WriteAllText(sqlFile, "SELECT 1" & vbLf & "SELECT 2" & vbLf & "SELECT 3")
        _form.OpenFile(sqlFile, 3, 100)
        Assert.False(_form.txtEditor.FileTruncated)
        Assert.Equal("TransactSQL", Editor.Document.Language.Key)
        Assert.Equal(2, Editor.Caret.DocumentPosition.Line)
    End Sub

    <Fact>
    Public Sub FormatXmlAndJsonIndentAndSwitchTheView()
        _form.Text = "<a><b>1</b></a>"
        _form.txtEditor.FormatXML()
        Assert.Equal("XML", Editor.Document.Language.Key)
        ' \r?\n lets the check pass whichever line ending the formatter writes.
        Assert.Matches("<a>\r?\n\s+<b>1</b>\r?\n</a>", _form.Text)

        _form.Text = "{""a"":1,""b"":[2]}"
        _form.txtEditor.FormatJSON()
        Assert.Equal("JSON", Editor.Document.Language.Key)
        Assert.Matches("\{\r?\n\s+""a"": 1,", _form.Text)

        ' Detection picks XML, JSON or plain text from the content.
        _form.Text = "{""x"":true}"
        ' Content that is a JSON object picks JSON, while plain words fall back to the text
        ' highlighter.
        _form.txtEditor.TryDetectViewAsLanguage()
        Assert.Equal("JSON", Editor.Document.Language.Key)
        _form.Text = "just words"
        _form.txtEditor.TryDetectViewAsLanguage()
        Assert.Equal("TextFileHighlighter", Editor.Document.Language.Key)
    End Sub

    <Fact>
    Public Sub ViewAsSwitchesTheLanguage()
        _form.Text = "$env:TEMP = 'x' # note"
        _form.txtEditor.SetViewAs(ucLplTextEditor.ViewAsMenu.PowerShell)
        Assert.IsType(Of PowerShellDynamicSyntaxLanguage)(Editor.Document.Language)
        ' $env:TEMP must come out as a single environment-variable token.
        Assert.Contains(Tuple.Create("EnvVarToken", "$env:TEMP"), TokensOf(_form.Text))

        ' Every view except PlainText must enable lexical parsing and define a DefaultState.
        For Each v As ucLplTextEditor.ViewAsMenu In [Enum].GetValues(GetType(ucLplTextEditor.ViewAsMenu))
            _form.txtEditor.SetViewAs(v)
            If v = ucLplTextEditor.ViewAsMenu.PlainText Then
                Assert.False(Editor.Document.LexicalParsingEnabled)
            Else
                Assert.True(Editor.Document.LexicalParsingEnabled, v.ToString())
                Assert.NotNull(Editor.Document.Language.LexicalStates("DefaultState"))
            End If
        Next
        ' The EVTXECMD view uses the YAML language.
        _form.txtEditor.SetViewAs(ucLplTextEditor.ViewAsMenu.EVTXECMD)
        Assert.Equal("YAML", Editor.Document.Language.Key)
    End Sub
End Class
