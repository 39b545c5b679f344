' Supplies the shared editor behaviour for SQL-style dynamic languages: folding of comments,
' regions and inline script blocks, hover and caret quick info, member-list and path completion,
' and parameter info for function calls. Most lookups go through CodeComletionTable, a
' per-instance cache holding one DataTable per Language value, read from an embedded XML resource
' or built from the lexer's default-state pattern groups. GetKeywordTooltip turns one row of that
' table into tooltip markup. Quick info first asks GetQuickInfoForToken for details about dates,
' numbers, GUIDs, IPs, URLs and paths, and falls back to the keyword table. Parameter info walks
' back from the caret to the enclosing '(' and reads the function's Code Insight declarations. It
' stores them as Context so the bold parameter can be rebuilt each time the editor's parameter
' index changes.
Option Strict Off

Imports AlreLor.Extensions
Imports ActiproSoftware.Products.SyntaxEditor
Imports ActiproSoftware.SyntaxEditor
Imports ActiproSoftware.SyntaxEditor.Addons.Dynamic
Imports AlreLor.WinForms
Imports System.IO
Imports Humanizer

Namespace SyntaxEditor.Languages

    ''' <summary>
    ''' Concrete languages derive from this class. The Language property picks which cached
    ''' completion table every tooltip, completion and parameter lookup here reads.
    ''' </summary>
    Public MustInherit Class SqlLikeDynamicSyntaxLanguageBase : Inherits DynamicOutliningSyntaxLanguage

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Passes key and secure straight to the base dynamic language constructor; the
        ''' parameterless form leaves both to the base defaults.
        ''' </summary>
        Public Sub New(key As String, secure As Boolean)
            MyBase.New(key, secure)
        End Sub

        ''' <summary>
        ''' Chooses the cache slot in LoadCodeComletionTable. Changing it after a table was loaded
        ''' makes later lookups read the table cached for the new value rather than reloading the
        ''' old one.
        ''' </summary>
        Public Property Language() As ucLplTextEditor.Language = ucLplTextEditor.Language.LogParserSQL

        Public Property SyntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor = Nothing

        ''' <summary>
        ''' Gates path completion. When False, the file-path triggers return without showing
        ''' anything, and a typed slash or backslash in ShowIntelliPromptMemberList opens no path
        ''' completer.
        ''' </summary>
        Public Property InteliPromptFilePathSupport() As Boolean = True

        ''' <summary>
        ''' Snippets are off while quick info, member list and parameter info are on.
        ''' OnSyntaxEditorTriggerActivated also reads the member-list flag before offering file
        ''' paths.
        ''' </summary>
        Public Overrides ReadOnly Property IntelliPromptCodeSnippetsSupported() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IntelliPromptQuickInfoSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IntelliPromptMemberListSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IntelliPromptParameterInfoSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Maps the key of the next token to a folding node. Each start and end pair shares one
        ''' outlining key, so the end token closes the node its partner opened. A token with any
        ''' other key leaves both ByRef arguments untouched, so it neither opens nor closes a node.
        ''' </summary>
        Public Overrides Sub GetTokenOutliningAction(ByVal tokenStream As TokenStream, ByRef outliningKey As String, ByRef tokenAction As OutliningNodeAction)
            Select Case tokenStream.Peek.Key
                Case "MultiLineCommentStartToken"
                    outliningKey = "MultiLineComment" : tokenAction = OutliningNodeAction.Start
                Case "MultiLineCommentEndToken"
                    outliningKey = "MultiLineComment" : tokenAction = OutliningNodeAction.[End]
                Case "RegionStartToken"
                    outliningKey = "Region" : tokenAction = OutliningNodeAction.Start
                ' EndRegionStartToken ends a node under the same "Region" key that
                ' RegionStartToken starts.
                Case "EndRegionStartToken"
                    outliningKey = "Region" : tokenAction = OutliningNodeAction.[End]
                Case "InlineDotNetScriptStartToken"
                    outliningKey = "Inline .Net script" : tokenAction = OutliningNodeAction.Start
                Case "InlineDotNetScriptEndToken"
                    outliningKey = "Inline .Net script" : tokenAction = OutliningNodeAction.[End]
            End Select
        End Sub

        ''' <summary>
        ''' The reset value and the ShouldSerialize comparison must name the same delimiter, so that
        ''' only a delimiter other than "--" is persisted.
        ''' </summary>
        Public Overrides Sub ResetLineCommentDelimiter()
            MyBase.LineCommentDelimiter = "--"
        End Sub

        Public Overrides Function ShouldSerializeLineCommentDelimiter() As Boolean
            Return (MyBase.LineCommentDelimiter <> "--")
        End Function

        Protected Overrides Sub OnDocumentAutomaticOutliningComplete(ByVal document As Document, ByVal e As DocumentModificationEventArgs)
            If e.IsProgrammaticTextReplacement Then
            End If
        End Sub

        ''' <summary>
        ''' Chooses the placeholder shown when a node is folded, based on the key of the token at
        ''' the node's start offset. Nodes opened by any other key keep whatever CollapsedText they
        ''' already had.
        ''' </summary>
        Public Overrides Sub SetOutliningNodeCollapsedText(ByVal node As OutliningNode)
            ' Get the open text
            Dim tokens As TokenCollection = node.Document.Tokens
            ' IndexOf(offset) finds the token that holds the start offset, so tokens(tokenIndex)
            ' is the token that opened the node.
            Dim tokenIndex As Integer = tokens.IndexOf(node.StartOffset)
            Dim text As String = tokens(tokenIndex).Key
            Select Case text
                Case "MultiLineCommentStartToken"
                    node.CollapsedText = "/**/"
                Case "InlineDotNetScriptStartToken"
                    node.CollapsedText = "<% Inline Script %>"
                ' A region's label is the concatenated text of the tokens after the start token,
                ' up to the first CommentStringEndToken, trimmed. For example, tokens " " and
                ' "Setup" before that end token collapse to "Setup". With no such token, the loop
                ' runs on to the document's last token.
                Case "RegionStartToken"
                    Dim display As String = String.Empty
                    tokenIndex += 1
                    While tokenIndex < tokens.Count
                        If Not (tokens(tokenIndex).Key = "CommentStringEndToken") Then
                            display &= tokens.Document.GetTokenText(tokens(tokenIndex))
                        Else
                            Exit While
                        End If
                        tokenIndex += 1
                    End While
                    node.CollapsedText = display.Trim
            End Select
        End Sub

        ''' <summary>
        ''' Handles lexer triggers while no member list is open. File-path triggers open path
        ''' completion; every other trigger falls through to keyword completion, unless the token
        ''' before the caret is one of the listed reserved words.
        ''' </summary>
        Protected Overrides Sub OnSyntaxEditorTriggerActivated(ByVal syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, e As TriggerEventArgs)
            ' A list that is already visible is left alone, so a trigger fired while it is open
            ' neither clears nor rebuilds it.
            If ((Not syntaxEditor.IntelliPrompt.MemberList.Visible)) Then
                syntaxEditor.IntelliPrompt.MemberList.Clear()
                syntaxEditor.IntelliPrompt.MemberList.MatchBasedOnItemPreText = True
                ' The stream starts at the caret offset, so its Token is the token that holds the
                ' caret. That may be the separator just after the typed text rather than the word
                ' itself.
                Dim textStream As TextStream = syntaxEditor.Document.GetTextStream(syntaxEditor.Caret.Offset)
                If textStream.Token IsNot Nothing Then
                    Select Case e.Trigger.Key
                        Case "FilePathTrigger", "FilePathTriggerBack"
                            ' Both flags must be on. Otherwise the method returns, and no keyword
                            ' list is shown for this trigger either.
                            If Not InteliPromptFilePathSupport OrElse Not IntelliPromptMemberListSupported Then Return
                            Select Case textStream.Token.Key
                                Case "DocumentEndToken", "LineTerminatorToken", "WhitespaceToken", "DoubleQuoteStringEndToken", "StringDefaultToken", "SingleQuoteStringEndToken"
                                    ' The caret is past the path: the token before it is the one completed.
                                    If textStream.ReadTokenReverse Is Nothing OrElse Not textStream.Token.Key.IsIn({"FilePathToken", "StringDefaultToken"}) Then Return
                                ' The caret is already on a path or plain string token, so that
                                ' token is completed as it stands.
                                Case "FilePathToken", "StringDefaultToken"
                                ' Any other token under the caret means the trigger did not fire
                                ' inside a path, so nothing is shown.
                                Case Else
                                    Return
                            End Select

                            ' The completer gets the path text of the current token and a single
                            ' quote character. Listing and inserting entries happen in that class,
                            ' and returning here keeps keyword completion from also running.
                            Dim completer As New FilePathISenseCompleter(syntaxEditor, textStream.TokenText, "'"c)
                            completer.Show()
                            Return
                        ' MemberListTrigger, like any other trigger key not listed, falls through
                        ' to keyword completion below.
                        Case "MemberListTrigger"
                    End Select

                    ' When the caret sits exactly at the start of a separator, bracket, whitespace
                    ' or string-end token, the stream steps back one token. The word before the
                    ' caret then becomes the current token, and its text seeds the completer. The
                    ' PeekTokenReverse test makes sure such a previous token exists.
                    If textStream.PeekTokenReverse IsNot Nothing AndAlso textStream.Token IsNot Nothing Then
                        Select Case textStream.Token.Key
                            Case "LineTerminatorToken", "WhitespaceToken", "CmdDividers", "DocumentEndToken", "DefaultToken", "OpenParenthesisToken", "OpenCurlyBraceToken", "CloseCurlyBraceToken", "CloseParenthesisToken", "SingleQuoteStringEndToken", "DoubleQuoteStringEndToken", "CloseSquareBraceToken"
                                If textStream.Token.StartOffset = syntaxEditor.Caret.Offset Then textStream.GoToPreviousToken()
                        End Select
                    End If

                    ' lastToken is the token just before the current one, and its text is compared
                    ' upper-cased. So "from" or "From" suppresses completion just as "FROM" does,
                    ' but only when the lexer keyed that token as ReservedWordToken.
                    Dim lastToken = textStream.PeekTokenReverse()
                    Dim text As String = ""
                    If lastToken IsNot Nothing Then
                        text = textStream.Document.GetSubstring(lastToken.StartOffset, lastToken.Length).ToUpper
                        If (lastToken.Key = "ReservedWordToken" AndAlso (text = "AS" _
                                                                    OrElse text = "ORDER" _
                                                                    OrElse text = "GROUP" _
                                                                    OrElse text = "INTO" _
                                                                    OrElse text = "TOP" _
                                                                    OrElse text = "LIMIT" _
                                                                    OrElse text = "JOIN" _
                                                                    OrElse text = "FROM")
                        ) Then Return
                    End If

                    ' The completer is given the current token text as the word typed so far.
                    ' Building, filtering and showing its items happen in that class.
                    Dim cests = New LogParserCommandsISenseCompleter(syntaxEditor, textStream.TokenText)
                    cests.Show()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds the tooltip markup for the token at offset: token details first, then the keyword
        ''' table. For IP, URL and path tokens it also adds a smart tag over the token. It returns
        ''' Nothing for an empty token, and also when neither source has anything to say.
        ''' </summary>
        Private Function GetQuickInfo(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, ByRef offset As Integer) As String
            Dim textStream As TextStream = syntaxEditor.Document.GetTextStream(offset)
            ' Moving to the token start makes TokenText and Token describe the whole token under
            ' offset, not the part after it.
            If Not textStream.IsAtTokenStart Then textStream.GoToCurrentTokenStart()
            Dim tokenText As String = textStream.TokenText
            If (tokenText = "") Then Return Nothing
            Dim sb As New Text.StringBuilder
            ' GetQuickInfoForToken returns Nothing, or an empty string for a real number it cannot
            ' parse, when it has no details for this token.
            Dim quickInfoForToken As String = Me.GetQuickInfoForToken(syntaxEditor, textStream.Token.Key, tokenText)
            If String.IsNullOrEmpty(quickInfoForToken) Then
                ' With no token details, any smart tag in the editor is cleared, so a tag added by
                ' an earlier hover over another token does not stay.
                syntaxEditor.IntelliPrompt.SmartTag.Clear()
            Else
                ' The first line echoes the escaped token text under a Text label, ahead of the
                ' detail lines.
                sb.AppendLine(String.Format(DefaultKeyValueQuickInfoFormat, "Text", IntelliPrompt.EscapeMarkupText(tokenText)))

                sb.AppendLine(quickInfoForToken)
            End If

            ' Trim drops the trailing newline left by the last AppendLine, and CRLF pairs become
            ' <br /> because the tooltip is rendered as markup. An empty builder gives an empty
            ' string.
            Dim s As String = sb.ToString().Trim().Replace(vbCrLf, "<br />")
            ' Only IP, URL and path tokens get a smart tag. The Tag keeps the raw token text and
            ' the built markup together.
            If Not String.IsNullOrEmpty(s) AndAlso textStream.Token.Key.IsIn({
                                                                               "IpAddress",
                                                                               "UrlToken",
                                                                               "SourceFilePathToken",
                                                                               "FilePathToken",
                                                                               "FilePathWithWildcards",
                                                                               "FolderPathToken"
                                                                               }, True) Then
                ' The tag key joins "MouseHover_" with the token key, for example
                ' MouseHover_UrlToken. Its Tag keeps the raw token text and the finished markup,
                ' and it covers the token's TextRange.
                Dim tag As New SmartTag("MouseHover_" & textStream.Token.Key, GlobalProperties.GlobalImages.GetImage16x16("menu"), "Click here for more options for this token.") With {.Tag = New Tuple(Of String, String)(tokenText, s)}
                syntaxEditor.IntelliPrompt.SmartTag.Add(tag, textStream.Token.TextRange)
                Return s
            End If
            ' Other tokens with special info (dates, numbers, GUIDs) show the built markup too.
            If Not String.IsNullOrEmpty(s) Then Return s
            ' Without token details, the text is looked up as a keyword, so a word such as SELECT
            ' gets its table tooltip, or Nothing if the table does not list it.
            Return GetQuickInfoForKeyword(syntaxEditor, tokenText)
        End Function

        ''' <summary>
        ''' Resolves a declaration such as "LEFT(text, count)" to the first table row whose Keyword,
        ''' trimmed and upper-cased, equals the text before the first '('. It returns that row's
        ''' tooltip with the parameter at parameterIndex in bold. A declaration without '(', a
        ''' missing table or no matching row gives an empty string.
        ''' </summary>
        Private Function GetQuickInfoForFunctionDeclaration(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, functionDeclaration As String, parameterIndex As Integer, reflectionIconsEnabled As Boolean) As String
            If functionDeclaration.IndexOf("(") >= 0 Then
                functionDeclaration = functionDeclaration.Substring(0, functionDeclaration.IndexOf("(")).Trim.ToUpper
                Dim fdTable = CodeComletionTable
                If fdTable Is Nothing Then Return ""
                For idx = 0 To fdTable.Rows.Count - 1
                    Dim dr = fdTable.Rows(idx)
                    If dr.Item("Keyword").ToString.Trim.ToUpper = functionDeclaration Then
                        Return GetKeywordTooltip(dr, parameterIndex)
                    End If
                Next
            End If
            Return ""
        End Function

        ''' <summary>
        ''' One key/value line of quick info: {0} is the label in teal and {1} the value in blue.
        ''' Values are escaped before they are inserted, because the result is markup.
        ''' </summary>
        Const DefaultKeyValueQuickInfoFormat = "<span style=""color: teal;"">{0}</span>: <span style=""color: blue;"">{1}</span>"

        ''' <summary>
        ''' Both parts are escaped so that token text containing '&lt;' or '&amp;' cannot break the
        ''' tooltip markup.
        ''' </summary>
        Private Function FormatQuickInfo(title As String, text As String) As String
            Return String.Format(DefaultKeyValueQuickInfoFormat, IntelliPrompt.EscapeMarkupText(title), IntelliPrompt.EscapeMarkupText(text))
        End Function

        ''' <summary>
        ''' A single Gregorian calendar instance serves the week-of-year and days-in-month figures
        ''' for every date token.
        ''' </summary>
        Dim m_MyCalendar As New System.Globalization.GregorianCalendar

        ''' <summary>
        ''' Returns markup lines of facts derived from date, URL, GUID, integer, real, IP and path
        ''' tokens, chosen by the lexer token key. Any other key, or a date or integer that fails to
        ''' parse, leaves sb Nothing and returns Nothing. An exception inside a case adds an
        ''' "Unexpected error" line after whatever was already built.
        ''' </summary>
        Private Function GetQuickInfoForToken(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, key As String, tokenText As String) As String
            Dim sb As Text.StringBuilder = Nothing
            Try
                ' The fixed en-US culture is used for most formatting and number parsing, so the
                ' output does not follow the machine's locale. The date parsing below uses the
                ' current culture instead.
                Dim culture = Globalization.CultureInfo.GetCultureInfo("en-US")
                Select Case key
                    Case "ISO date", "Culture specific dates"
                        Dim time As Date
                        ' The text is tried as written, then with commas turned into dots, then
                        ' with dots turned into commas. That way a date written with the other
                        ' separator still parses.
                        Dim parsed = Date.TryParse(tokenText, time)
                        If Not parsed Then parsed = Date.TryParse(tokenText.Replace(",", "."), time)
                        If Not parsed Then parsed = Date.TryParse(tokenText.Replace(".", ","), time)
                        If Not parsed Then Exit Select
                        sb = New Text.StringBuilder
                        ' Integer division groups months by three: month 5 gives (5 - 1) \ 3 + 1 =
                        ' 2, so Q2, and month 12 gives 4.
                        Dim Quarter As Integer = (time.Month - 1) \ 3 + 1
                        sb.AppendLine(FormatQuickInfo("ISO Date", time.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)))
                        sb.AppendLine(FormatQuickInfo("Time", time.ToString("T", culture)))
                        ' Humanizer phrases the moment relative to now, and the result is then
                        ' sentence-cased.
                        sb.AppendLine(FormatQuickInfo("When", time.Humanize().ApplyCase(Humanizer.LetterCasing.Sentence)))
                        sb.AppendLine(FormatQuickInfo("Long Date", time.ToString("D", culture).ApplyCase(Humanizer.LetterCasing.Title)))
                        sb.AppendLine(FormatQuickInfo("Short Date", time.ToString("d", culture)))
                        sb.Append(FormatQuickInfo("Universal Sortable time", time.ToString("u", culture)))
                        sb.AppendLine(FormatQuickInfo("RFC 1123", time.ToString("R", culture)))
                        sb.AppendLine(FormatQuickInfo("Quarter", "Q" & Quarter))
                        sb.AppendLine(FormatQuickInfo("Month Name", time.ToString("MMMM", culture).ApplyCase(Humanizer.LetterCasing.Sentence)))
                        sb.AppendLine(FormatQuickInfo("Day of Week Name", time.ToString("dddd", culture).ApplyCase(Humanizer.LetterCasing.Sentence)))
                        ' DayOfWeek runs from Sunday = 0 to Saturday = 6, so adding 1 shows Sunday
                        ' as 1 and Saturday as 7.
                        sb.AppendLine(FormatQuickInfo("Day of Week", CInt(time.DayOfWeek) + 1))
                        sb.AppendLine(FormatQuickInfo("Day of Year", time.DayOfYear))
                        ' ISO 8601 weeks start on Monday and week 1 holds the year's first Thursday;
                        ' a Monday to Wednesday is counted by a later day of its week, as
                        ' FirstFourDayWeek alone gives 53 where ISO has week 1 of the next year.
                        sb.AppendLine(FormatQuickInfo("Week of Year ISO", m_MyCalendar.GetWeekOfYear(If(time.DayOfWeek >= DayOfWeek.Monday AndAlso time.DayOfWeek <= DayOfWeek.Wednesday, time.AddDays(3), time), Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)))
                        ' Days in the token's own month and year, so February shows 29 in a leap
                        ' year and 28 otherwise.
                        sb.AppendLine(FormatQuickInfo("Days in Month", m_MyCalendar.GetDaysInMonth(time.Year, time.Month)))
                        sb.AppendLine(FormatQuickInfo("Is Leap Year", If(Date.IsLeapYear(time.Year), "Yes", "No")))
                        ' IsDaylightSavingTime judges the parsed value in the machine's local time
                        ' zone.
                        sb.AppendLine(FormatQuickInfo("Is daylight saving time", If(time.IsDaylightSavingTime, "Yes", "No")))
                    Case "UrlToken"
                        sb = New Text.StringBuilder
                        sb.AppendLine(FormatQuickInfo("Url", "Yes"))
                        ' This hint is written as markup directly, not through FormatQuickInfo, so
                        ' its bold tags are kept.
                        sb.AppendLine("<b>CTRL + click to follow link.</b> Right click to see more options.")
                    Case "GuidToken"
                        sb = New Text.StringBuilder
                        ' The Guid constructor throws on text it cannot read as a GUID. The outer
                        ' Catch then reports it as an "Unexpected error" line.
                        Dim parsedGuid = New Guid(tokenText)
                        sb.AppendLine(FormatQuickInfo("Guid", "Yes"))
                        sb.AppendLine(FormatQuickInfo("32 digits", parsedGuid.ToString("N")))
                        sb.AppendLine(FormatQuickInfo("Enclosed in braces", parsedGuid.ToString("B")))
                        ' "X" prints the four-field hexadecimal form inside braces.
                        sb.AppendLine(FormatQuickInfo("Hexadecimal values", parsedGuid.ToString("X")))
                    ' Three token keys share one parser. Hex text is read in base 16. IntegerToken
                    ' is tried with en-US parsing as written and then with commas removed.
                    ' IntegerToken2, and an IntegerToken that failed both tries, is read with dots
                    ' removed, so "1.234.567" becomes 1234567.
                    Case "IntegerToken", "IntegerToken2", "HexNumberToken"
                        Dim ret As Long = 0
                        Dim parsed As Boolean = False
                        Try
                            If key = "HexNumberToken" Then
                                ' Convert.ToInt64 throws on a bad digit or overflow. The inner
                                ' Catch swallows that, so parsed stays False and this token gets
                                ' no details.
                                ret = Convert.ToInt64(tokenText, 16)
                                parsed = True
                            ElseIf key = "IntegerToken" AndAlso (Int64.TryParse(tokenText, Globalization.NumberStyles.Any, culture, ret) OrElse Long.TryParse(tokenText.Replace(",", ""), Globalization.NumberStyles.Any, culture, ret)) Then
                                parsed = True
                            ElseIf (Int64.TryParse(tokenText.Replace(".", ""), Globalization.NumberStyles.Any, culture, ret)) Then
                                parsed = True
                            End If
                        Catch ex As Exception

                        End Try
                        ' An unparsed number returns Nothing rather than an error line.
                        If Not parsed Then Exit Select
                        sb = New Text.StringBuilder
                        sb.AppendLine(FormatQuickInfo("Integer", ret.ToString("0", culture)))
                        sb.AppendLine(FormatQuickInfo("Formatted", ret.ToString("#,##0", culture)))
                        ' Humanizer spells the value out in words under the en-US culture,
                        ' sentence-cased.
                        sb.AppendLine(FormatQuickInfo("Words", (ret.ToWords(culture).ApplyCase(Humanizer.LetterCasing.Sentence))))
                        sb.AppendLine(FormatQuickInfo("Is even", If(ret Mod 2 = 0, "Yes", "No")))
                        ' A negative Long prints in two's complement: -1 shows as FFFFFFFFFFFFFFFF
                        ' here, and the octal and binary lines below do the same.
                        sb.AppendLine(FormatQuickInfo("Hex", ret.ToString("X")))
                        sb.AppendLine(FormatQuickInfo("Octal", Convert.ToString(ret, 8)))
                        sb.AppendLine(FormatQuickInfo("Binary", Convert.ToString(ret, 2)))
                        sb.AppendLine(FormatQuickInfo("Exponential", ret.ToString("E", culture)))
                        Dim ints As Integer
                        Try
                            ' Convert.ToInt32 throws outside the Int32 range. The Catch then skips
                            ' the Metric, Roman and Bytes lines but keeps every line added above.
                            ints = Convert.ToInt32(ret)
                            sb.AppendLine(FormatQuickInfo("Metric", ints.ToMetric(True, False, 2).ApplyCase(Humanizer.LetterCasing.Title)))
                            Try
                                ' ToRoman gets the absolute value. The empty Catch drops only the
                                ' Roman line for any value it rejects.
                                sb.AppendLine(FormatQuickInfo("Roman", Math.Abs(ints).ToRoman()))
                            Catch
                            End Try
                            ' Treats the number as a byte count and humanizes it with up to two
                            ' decimals, so 2048 shows as 2 KB.
                            sb.AppendLine(FormatQuickInfo("Bytes", ints.Bytes().Humanize("0.##", culture)))
                        Catch ex As Exception

                        End Try
                    ' sb is created before parsing, so an unparsable real returns an empty string
                    ' rather than Nothing, and GetQuickInfo treats that as having no details.
                    Case "RealNumber"
                        sb = New Text.StringBuilder
                        Dim ret As Double = 0
                        If Not (Double.TryParse(tokenText, Globalization.NumberStyles.Any, culture, ret)) Then Exit Select
                        sb.AppendLine(FormatQuickInfo("Rounded on two decimals", ret.ToString("#,##0.00", culture)))
                        ' Math.Round uses banker's rounding by default, so 2.5 shows as 2 and 3.5
                        ' shows as 4.
                        sb.AppendLine(FormatQuickInfo("Rounded Integer", Math.Round(ret, 0).ToString("0", culture)))
                        sb.AppendLine(FormatQuickInfo("Exponential", ret.ToString("E", culture)))
                        Try
                            ' A failing Metric or Bytes conversion skips the rest of this Try
                            ' without losing the lines already added.
                            sb.AppendLine(FormatQuickInfo("Metric", ret.ToMetric(True, False, 2).ApplyCase(Humanizer.LetterCasing.Title)))
                            sb.AppendLine(FormatQuickInfo("Bytes", ret.Bytes().Humanize("0.##", culture)))
                        Catch ex As Exception

                        End Try
                    Case "IpAddress"
                        sb = New Text.StringBuilder
                        sb.AppendLine(FormatQuickInfo("Token type", "IP Address"))
                        ' IPAddress.Parse throws on malformed text, and the outer Catch reports
                        ' that as an error line.
                        Dim ip = System.Net.IPAddress.Parse(tokenText)
                        sb.AppendLine(FormatQuickInfo("Address Family", ip.AddressFamily.ToString))
                        sb.AppendLine(FormatQuickInfo("Is IPv4 mapped to IPv6", ip.IsIPv4MappedToIPv6))
                        ip = Nothing
                    Case "SourceFilePathToken", "FilePathToken", "FilePathWithWildcards", "FolderPathToken"
                        sb = New Text.StringBuilder
                        ' Strips line breaks, tabs, spaces and single quotes from both ends, so a
                        ' quoted path token is looked up as the bare path.
                        tokenText = tokenText.Trim(vbLf, vbCr, vbTab, " "c, "'")
                        ' The directory part decides everything else. If it does not exist, both
                        ' lines report "No" and the file itself is never checked.
                        Dim directoryName As String = IO.Path.GetDirectoryName(tokenText)
                        sb.AppendLine(FormatQuickInfo("Directory name", directoryName))
                        If Not IO.Directory.Exists(directoryName) Then
                            sb.AppendLine(FormatQuickInfo("Directory exists", "No"))
                            sb.AppendLine(FormatQuickInfo("File exists", "No"))
                        Else
                            sb.AppendLine(FormatQuickInfo("Directory exists", "Yes"))
                            Dim fileName As String = Nothing
                            Dim lineNumber As String = Nothing

                            ' Only FilePathToken and SourceFilePathToken get file details.
                            ' Wildcard and folder tokens just report "File exists: No".
                            If key = "FilePathToken" Then
                                fileName = tokenText
                            ElseIf key = "SourceFilePathToken" Then
                                fileName = tokenText.Substring(0, tokenText.LastIndexOf(":"))
                                lineNumber = tokenText.Substring(tokenText.LastIndexOf(" ") + 1).Trim
                            Else
                                sb.AppendLine(FormatQuickInfo("File exists", "No"))
                            End If
                            ' Names containing '*' or '?' are skipped, so a wildcard pattern is
                            ' never handed to FileInfo.
                            If Not String.IsNullOrEmpty(fileName) AndAlso Not fileName.Contains("*") AndAlso Not fileName.Contains("?") Then
                                Dim info = New FileInfo(fileName)
                                sb.AppendLine(FormatQuickInfo("File exists", If(info.Exists, "Yes", "No")))
                                sb.AppendLine(FormatQuickInfo("File name", info.Name))
                                sb.AppendLine(FormatQuickInfo("Extension", info.Extension))
                                ' Size, times and attributes are read only for a file that exists,
                                ' because FileInfo.Length throws for a missing file.
                                If info.Exists Then
                                    sb.AppendLine(FormatQuickInfo("Size", info.Length.Bytes.Humanize("0.##", culture) & " (" & info.Length.ToString("#,##0") & " total bytes)"))
                                    sb.AppendLine(FormatQuickInfo("Creation time", info.CreationTime.ToString("u") & " (" & info.CreationTime.Humanize.ApplyCase(Humanizer.LetterCasing.Sentence) & ")"))
                                    sb.AppendLine(FormatQuickInfo("Last access time", info.LastAccessTime.ToString("u") & " (" & info.LastAccessTime.Humanize.ApplyCase(Humanizer.LetterCasing.Sentence) & ")"))
                                    sb.AppendLine(FormatQuickInfo("Last write time", info.LastWriteTime.ToString("u") & " (" & info.LastWriteTime.Humanize.ApplyCase(Humanizer.LetterCasing.Sentence) & ")"))
                                    sb.AppendLine(FormatQuickInfo("Attributes", info.Attributes.ToString))
                                End If
                            End If
                            If Not String.IsNullOrEmpty(lineNumber) Then
                                sb.AppendLine(FormatQuickInfo("File line No.", lineNumber))
                            End If
                            ' Every branch where the directory exists ends with the follow-link
                            ' hint, whether or not the file was found.
                            sb?.AppendLine("<b>CTRL + click to follow link.</b> Right click to see more options.")
                        End If
                End Select
            Catch ex As Exception
                ' An exception thrown before any builder was made still produces a message,
                ' because sb may still be Nothing at this point.
                If sb Is Nothing Then sb = New Text.StringBuilder
                sb.AppendLine(FormatQuickInfo("Unexpected error", ex.Message))
            End Try
            If sb Is Nothing Then Return Nothing

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Linear search for the first row whose trimmed Keyword equals the word, ignoring case,
        ''' returning that row's tooltip. A missing table or no match gives Nothing.
        ''' </summary>
        Private Function GetQuickInfoForKeyword(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, keyword As String) As String
            keyword = keyword.ToUpper
            Dim fdTable = CodeComletionTable
            If fdTable Is Nothing Then Return Nothing
            For i = 0 To fdTable.Rows.Count - 1
                Dim dr As DataRow = fdTable.Rows(i)
                If dr.Item("Keyword").ToString.Trim.Equals(keyword, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim tooltip As String = GetKeywordTooltip(dr)
                    Return tooltip
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Shared by explicit member-list and complete-word requests. It picks the token at or
        ''' before the caret, starts path completion for a slash or backslash, and otherwise
        ''' prepares keyword completion. It returns True once path completion is shown, or when the
        ''' member list ends up holding items.
        ''' </summary>
        Private Overloads Function ShowIntelliPromptMemberList(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, completeWord As Boolean) As Boolean
            ' Blocks until a pending semantic parse of the document is done, so the tokens read
            ' next match the current text.
            SemanticParserService.WaitForParse(SemanticParserServiceRequest.GetParseHashKey(syntaxEditor.Document, syntaxEditor.Document))
            If Not syntaxEditor.IntelliPrompt.MemberList.Visible Then
                ' TextRange.Deleted stands for "no range": in that case the list is later shown at
                ' the caret instead of over a word to replace.
                Dim replacementRange As TextRange = TextRange.Deleted
                ' Try to determine the replacement range automatically
                Dim ts As TextStream = syntaxEditor.Document.GetTextStream(syntaxEditor.Caret.Offset)
                ' At a token start the caret lies between tokens, so the previous token is
                ' examined and no range is replaced. Inside a token, the whole token becomes the
                ' range. For example, a caret between E and L of SELECT replaces all of SELECT.
                If ts.IsAtTokenStart Then
                    If ts.Offset > 0 Then ts.GoToPreviousToken()
                Else
                    ts.GoToCurrentTokenStart()
                    replacementRange = ts.Token.TextRange
                End If
                syntaxEditor.IntelliPrompt.MemberList.Clear()
                syntaxEditor.IntelliPrompt.MemberList.MatchBasedOnItemPreText = True
                If ts.Token IsNot Nothing Then
                    ' A lone slash or backslash token starts path completion, but only while path
                    ' support is on.
                    Select Case ts.TokenText
                        Case "\", "/"
                            If InteliPromptFilePathSupport Then
                                Select Case ts.Token.Key
                                    Case "DocumentEndToken", "LineTerminatorToken", "WhitespaceToken", "DoubleQuoteStringEndToken", "StringDefaultToken", "SingleQuoteStringEndToken"
                                        ' When there is no previous token there is nothing to
                                        ' complete, and True is returned without any list.
                                        If ts.ReadTokenReverse Is Nothing Then Return True
                                End Select

                                ' Only a path or plain string token gets the path completer. Any
                                ' other token falls to the item-count check below.
                                If ts.Token.Key = "FilePathToken" OrElse ts.Token.Key = "StringDefaultToken" Then
                                    Dim completer As New FilePathISenseCompleter(syntaxEditor, ts.TokenText, "'"c)
                                    completer.Show()
                                    Return True
                                End If
                            End If
                        Case Else
                            ' Same step back as in OnSyntaxEditorTriggerActivated: a caret at the
                            ' start of a separator takes the word before it.
                            If ts.PeekTokenReverse IsNot Nothing AndAlso ts.Token IsNot Nothing Then
                                Select Case ts.Token.Key
                                    Case "LineTerminatorToken", "WhitespaceToken", "CmdDividers", "DocumentEndToken", "DefaultToken", "OpenParenthesisToken", "OpenCurlyBraceToken", "CloseCurlyBraceToken", "CloseParenthesisToken", "SingleQuoteStringEndToken", "DoubleQuoteStringEndToken", "CloseSquareBraceToken"
                                        If ts.Token.StartOffset = syntaxEditor.Caret.Offset Then ts.GoToPreviousToken()
                                End Select
                            End If

                            Dim cests = New LogParserCommandsISenseCompleter(syntaxEditor, ts.TokenText)
                    End Select

                    ' With items present, a deleted range shows the list at the caret.
                    ' Complete-word asks the list to complete over the range. Otherwise the list
                    ' opens over the range, so the word is replaced when an item is chosen.
                    If syntaxEditor.IntelliPrompt.MemberList.Count > 0 Then
                        If replacementRange.IsDeleted Then
                            syntaxEditor.IntelliPrompt.MemberList.Show()
                        ElseIf completeWord Then
                            syntaxEditor.IntelliPrompt.MemberList.CompleteWord(replacementRange.StartOffset, replacementRange.Length)
                        Else
                            syntaxEditor.IntelliPrompt.MemberList.Show(replacementRange.StartOffset, replacementRange.Length)
                        End If
                        Return True
                    End If
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Shows parameter info for the call whose '(' ends at offset. The token before offset must
        ''' be '(', and the token before that must be a FunctionToken with declarations that have
        ''' parameters. Each declaration becomes one overload entry with the current parameter in
        ''' bold. The declaration list is kept as Context for later refreshes.
        ''' </summary>
        Private Function ShowParameterInfoCore(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, offset As Integer) As Boolean
            ' Hide any existing parameter info tooltip
            syntaxEditor.IntelliPrompt.ParameterInfo.Hide()

            ' Prepare the parameter info
            syntaxEditor.IntelliPrompt.ParameterInfo.Info.Clear()
            ' The new list starts at the first overload; entries from any earlier call were
            ' cleared just above.
            syntaxEditor.IntelliPrompt.ParameterInfo.SelectedIndex = 0

            Dim textStream As TextStream = syntaxEditor.Document.GetTextStream(offset)
            If Not textStream.IsAtTokenStart Then textStream.GoToCurrentTokenStart()

            ' Find the opening parenthesis of the method call
            textStream.GoToPreviousToken()
            Dim tokenText As String = textStream.TokenText
            If (tokenText = "(") Then

                ' Find the name of the function based on the known member namespaces
                textStream.GoToPreviousToken()
                ' Only a FunctionToken key qualifies. A '(' after any other token, such as a
                ' keyword or a name, shows nothing and returns False.
                If (textStream.Token.Key = "FunctionToken") Then

                    tokenText = textStream.TokenText
                    Dim functionVariants As List(Of String) = Me.GetFunctionVariants(tokenText)
                    If (functionVariants.Count > 0) Then

                        ' Determine if we have any parameters to show
                        Dim hasParams As Boolean = False
                        For Each function1 As String In functionVariants
                            ' A declaration without '(' gives Nothing. One with '(' always counts,
                            ' even "F()", because splitting an empty parameter string still yields
                            ' one empty item.
                            If (GetFunctionParameters(function1) IsNot Nothing) Then hasParams = True
                        Next

                        If hasParams Then

                            ' Find the range of valid parameters (if within the same line)
                            Dim validTextRange As New TextRange(offset)
                            ' offset - 1 lands on the '(' itself, so GoToNextMatchingToken can
                            ' jump to its closing ')'.
                            textStream.Offset = offset - 1

                            ' With a matching ')', the valid range runs from offset to just past
                            ' it: a '(' ending at 11 and a ')' at 20 give 11 to 21. Without one,
                            ' the range ends one past the end of the line, and the editor uses it
                            ' to decide where the tooltip stays open.
                            If textStream.GoToNextMatchingToken(textStream.Token) Then
                                validTextRange = New TextRange(offset, textStream.Offset + 1)
                            Else
                                Dim lineIndex As Integer = syntaxEditor.Document.Lines.IndexOf(offset)
                                validTextRange = New TextRange(offset, Math.Max(offset, syntaxEditor.Document.Lines(lineIndex).EndOffset) + 1)
                            End If


                            ' Show the parsed constructors as overload info
                            syntaxEditor.IntelliPrompt.ParameterInfo.ValidTextRange = validTextRange
                            syntaxEditor.IntelliPrompt.ParameterInfo.CloseDelimiterCharacter = ")"c
                            ' The parameter index is updated before the entries are built, so each
                            ' entry bolds the parameter the caret is on from the start.
                            syntaxEditor.IntelliPrompt.ParameterInfo.UpdateParameterIndex()
                            For Each function1 As String In functionVariants
                                syntaxEditor.IntelliPrompt.ParameterInfo.Info.Add(GetQuickInfoForFunctionDeclaration(syntaxEditor, function1, syntaxEditor.IntelliPrompt.ParameterInfo.ParameterIndex, True))
                            Next
                            ' UpdateParameterInfoSelectedText later reads this list back by
                            ' SelectedIndex to rebuild the entry being shown.
                            syntaxEditor.IntelliPrompt.ParameterInfo.Context = functionVariants
                            syntaxEditor.IntelliPrompt.ParameterInfo.Show(offset)

                            Return True

                        End If
                    End If
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Rebuilds the selected overload's markup from the declaration kept in Context, using the
        ''' current ParameterIndex. Without force, it only fills an entry that is still Nothing. It
        ''' returns True when the entry was rewritten, so the caller knows to resize the tooltip.
        ''' </summary>
        Private Function UpdateParameterInfoSelectedText(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, force As Boolean) As Boolean
            If (syntaxEditor.IntelliPrompt.ParameterInfo.Visible) Then
                Dim functionParameters As IList(Of String) = TryCast(syntaxEditor.IntelliPrompt.ParameterInfo.Context, IList(Of String))
                ' The type and index checks keep a foreign Context, or a selection past its end,
                ' from being used as a declaration.
                If (functionParameters IsNot Nothing AndAlso syntaxEditor.IntelliPrompt.ParameterInfo.SelectedIndex < functionParameters.Count) Then

                    Dim functionParameterText As String = functionParameters(syntaxEditor.IntelliPrompt.ParameterInfo.SelectedIndex)
                    If (force OrElse syntaxEditor.IntelliPrompt.ParameterInfo.Info(syntaxEditor.IntelliPrompt.ParameterInfo.SelectedIndex) Is Nothing) Then
                        syntaxEditor.IntelliPrompt.ParameterInfo.Info(syntaxEditor.IntelliPrompt.ParameterInfo.SelectedIndex) = GetQuickInfoForFunctionDeclaration(syntaxEditor, functionParameterText, syntaxEditor.IntelliPrompt.ParameterInfo.ParameterIndex, True)
                        Return True
                    End If
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Complete-word uses the shared member-list routine with completeWord True, so a word
        ''' under the caret is completed rather than just listed.
        ''' </summary>
        Public Overrides Function IntelliPromptCompleteWord(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor) As Boolean
            Return ShowIntelliPromptMemberList(syntaxEditor, True)
        End Function

        ''' <summary>
        ''' The selected item's description is looked up by its text in the completion table. An
        ''' item the table does not list gets Nothing.
        ''' </summary>
        Protected Overrides Sub OnSyntaxEditorIntelliPromptMemberListItemDescriptionRequested(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, e As EventArgs)
            Dim info As IntelliPromptMemberListItem = syntaxEditor.IntelliPrompt.MemberList.SelectedItem
            If info IsNot Nothing Then
                info.Description = GetQuickInfoForKeyword(syntaxEditor, info.Text)
            End If
        End Sub

        ''' <summary>
        ''' When the current parameter changes, the selected overload is rebuilt with the new bold
        ''' parameter. The tooltip is then remeasured at its present location, because its markup
        ''' has changed.
        ''' </summary>
        Protected Overrides Sub OnSyntaxEditorIntelliPromptParameterInfoParameterIndexChanged(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, e As EventArgs)
            If UpdateParameterInfoSelectedText(syntaxEditor, True) Then syntaxEditor.IntelliPrompt.ParameterInfo.MeasureAndResize(syntaxEditor.IntelliPrompt.ParameterInfo.Bounds.Location)
        End Sub

        ''' <summary>
        ''' '(' opens parameter info directly at the caret, which sits just after it. ')' searches
        ''' back for an enclosing call. Comma, '*' and '+' do nothing here. Any other key searches
        ''' back only if no tooltip is open, the caret is past offset 1 and the current token
        ''' belongs to DefaultState, so typing in other lexical states starts nothing.
        ''' </summary>
        Protected Overrides Sub OnSyntaxEditorKeyTyped(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, e As KeyTypedEventArgs)
            Select Case e.KeyChar
                Case "("c
                    If syntaxEditor.Caret.Offset > 1 Then
                        ShowParameterInfoCore(syntaxEditor, syntaxEditor.Caret.Offset)
                    End If
                Case ")"c
                    If syntaxEditor.Caret.Offset > 1 Then
                        ShowIntelliPromptParameterInfo(syntaxEditor)
                    End If
                Case ","c, "*"c, "+"c
                Case Else
                    If (Not syntaxEditor.IntelliPrompt.ParameterInfo.Visible And syntaxEditor.Caret.Offset > 1 And syntaxEditor.SelectedView.GetCurrentToken.LexicalState Is MyBase.LexicalStates("DefaultState")) Then
                        ShowIntelliPromptParameterInfo(syntaxEditor)
                    End If

            End Select
        End Sub

        ''' <summary>
        ''' Only fills a tooltip that nothing else has set yet, using the start of the token under
        ''' the mouse.
        ''' </summary>
        Protected Overrides Sub OnSyntaxEditorViewMouseHover(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, e As EditorViewMouseEventArgs)
            If (e.HitTestResult.Token IsNot Nothing AndAlso e.ToolTipText Is Nothing) Then

                Dim offset As Integer = e.HitTestResult.Token.StartOffset
                e.ToolTipText = Me.GetQuickInfo(syntaxEditor, offset)
            End If
        End Sub

        ''' <summary>
        ''' An explicit member-list request takes the shared routine with completeWord False, so the
        ''' list opens over the replace range instead of completing.
        ''' </summary>
        Public Overrides Function ShowIntelliPromptMemberList(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor) As Boolean
            Return ShowIntelliPromptMemberList(syntaxEditor, False)
        End Function

        ''' <summary>
        ''' Scans backwards from the caret's token for an unmatched '('. Each ')' jumps to its
        ''' matching token and raises depth; each '(' records its end offset and lowers depth. The
        ''' scan stops once depth drops below zero. For "F(a, " with the caret at the end, the first
        ''' '(' met takes depth to -1, so parameter info opens for F.
        ''' </summary>
        Public Overrides Function ShowIntelliPromptParameterInfo(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor) As Boolean
            Dim minOffset As Integer = Math.Max(0, syntaxEditor.Caret.Offset - 500)
            Dim startOffset As Integer = -1
            Dim textStream As TextStream = syntaxEditor.Document.GetTextStream(syntaxEditor.Caret.Offset)
            textStream.GoToCurrentTokenStart()
            Dim found As Boolean = False
            Dim depth As Integer = 0
            ' The scan looks back at most 500 characters, so a caret farther than that from its
            ' '(' shows no parameter info.
            While textStream.Offset > minOffset
                Dim token As IToken = textStream.ReadTokenReverse()
                Select Case textStream.TokenText
                    Case ")"
                        textStream.GoToPreviousMatchingToken(token)
                        depth += 1
                    Case "("
                        startOffset = token.EndOffset
                        depth -= 1
                        If depth < 0 Then found = True
                End Select
                If found Then Exit While
            End While

            ' Both conditions are needed: startOffset proves that a '(' was seen, and a negative
            ' depth proves that it was not closed before the caret.
            If Not (startOffset = -1) And depth < 0 Then
                Return ShowParameterInfoCore(syntaxEditor, startOffset)
            End If
            Return False
        End Function

        ''' <summary>
        ''' At any offset above 0, the info shown is taken one character back, from the token the
        ''' caret has just passed. At offset 0 the caret's own token is used.
        ''' </summary>
        Public Overrides Function ShowIntelliPromptQuickInfo(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor) As Boolean
            Dim offset As Integer = syntaxEditor.Caret.Offset
            Dim quickInfo As String = GetQuickInfo(syntaxEditor, offset)
            If offset > 0 Then
                offset = syntaxEditor.Caret.Offset - 1
                quickInfo = GetQuickInfo(syntaxEditor, offset)
            End If

            If quickInfo IsNot Nothing Then
                syntaxEditor.IntelliPrompt.QuickInfo.Show(offset, quickInfo)
                Return True
            End If
            Return False
        End Function

        Private m_CodeComletionTablesCache As AlreLor.Utilities.LockingConcurrentDictionary(Of ucLplTextEditor.Language, DataTable) = Nothing
        Protected Overridable Function LoadCodeComletionTable() As DataTable
            ' The cache is created on the first call and holds one table per Language value for
            ' this instance, whose lexer the tables without a resource are built from.
            If m_CodeComletionTablesCache Is Nothing Then m_CodeComletionTablesCache = New AlreLor.Utilities.LockingConcurrentDictionary(Of ucLplTextEditor.Language, DataTable)(Function(x)
                                                                                                                                                                                   ' Each factory call builds a fresh table for the
                                                                                                                                                                                   ' Language key x it is given.
                                                                                                                                                                                   Dim t As New DataTable

                                                                                                                                                                                   ' Two Language values read a prepared table from
                                                                                                                                                                                   ' embedded XML resources. Every other value builds
                                                                                                                                                                                   ' one from the default lexical state's pattern
                                                                                                                                                                                   ' groups.
                                                                                                                                                                                   If x = ucLplTextEditor.Language.GoogleBigQuery Then
                                                                                                                                                                                       t.ReadXml(ucLplTextEditor.GetResourceStream("BigQueryCodeCompleteTable.dt.xml"))
                                                                                                                                                                                   ElseIf x = ucLplTextEditor.Language.LogParserSQL Then
                                                                                                                                                                                       t.ReadXml(ucLplTextEditor.GetResourceStream("LPCodeCompleteTable.dt.xml"))
                                                                                                                                                                                   Else
                                                                                                                                                                                       ' A default state that is missing or not dynamic
                                                                                                                                                                                       ' leaves the table with no rows, so it ends up as
                                                                                                                                                                                       ' Nothing below.
                                                                                                                                                                                       Dim defaultPatternGroups As LexicalPatternGroupCollection = TryCast(MyBase.LexicalStates("DefaultState"), DynamicLexicalState)?.LexicalPatternGroups
                                                                                                                                                                                       If defaultPatternGroups IsNot Nothing Then
                                                                                                                                                                                           ' Rows built here fill only Type and Keyword.
                                                                                                                                                                                           ' Description, Example and Code Insight stay DBNull,
                                                                                                                                                                                           ' so GetFunctionVariants finds no declarations and
                                                                                                                                                                                           ' tooltips show only the type and the keyword.
                                                                                                                                                                                           t.Columns.Add("Type")
                                                                                                                                                                                           t.Columns.Add("Keyword")
                                                                                                                                                                                           t.Columns.Add("Description")
                                                                                                                                                                                           t.Columns.Add("Example")
                                                                                                                                                                                           t.Columns.Add("Code Insight")
                                                                                                                                                                                           ' Only pattern groups with one of these keys feed
                                                                                                                                                                                           ' the table. Their names match the group cases in
                                                                                                                                                                                           ' GetTokenTypeEnum and GetKeywordTooltip.
                                                                                                                                                                                           Dim tokenKeys As String() = {"ReservedWordPaternGroup", "FunctionPaternGroup", "AgregateFunctionPaternGroup", "OperatorTokenPaternGroup", "DataTypePaternGroup"}
                                                                                                                                                                                           For Each item As LexicalPatternGroup In defaultPatternGroups
                                                                                                                                                                                               If item.Key.IsIn(tokenKeys, True) Then
                                                                                                                                                                                                   For Each pattern As LexicalPattern In item
                                                                                                                                                                                                       Dim dr = t.NewRow
                                                                                                                                                                                                       dr.Item("Type") = item.Key
                                                                                                                                                                                                       ' Each pattern's text becomes one Keyword row, with
                                                                                                                                                                                                       ' its group key as the row's Type.
                                                                                                                                                                                                       dr.Item("Keyword") = pattern.Pattern
                                                                                                                                                                                                       t.Rows.Add(dr)
                                                                                                                                                                                                   Next
                                                                                                                                                                                               End If
                                                                                                                                                                                           Next
                                                                                                                                                                                       End If
                                                                                                                                                                                   End If

                                                                                                                                                                                   ' Exclude is added to every table, whether read from
                                                                                                                                                                                   ' a resource or built here, with a default of False.
                                                                                                                                                                                   t.Columns.Add("Exclude", GetType(Boolean)).DefaultValue = False

                                                                                                                                                                                   ' An empty table is returned as Nothing, and the
                                                                                                                                                                                   ' table lookups above test for Nothing before
                                                                                                                                                                                   ' reading rows.
                                                                                                                                                                                   If t.Rows.Count = 0 Then t = Nothing

                                                                                                                                                                                   Return t
                                                                                                                                                                               End Function)
            ' Looks up the table for the current Language value, building it through the factory
            ' above when that key is not yet cached.
            Return m_CodeComletionTablesCache.GetOrAdd(Language)
        End Function

        ''' <summary>
        ''' Each read goes through LoadCodeComletionTable, so it follows the current Language value.
        ''' </summary>
        Public ReadOnly Property CodeComletionTable As DataTable
            Get
                Return LoadCodeComletionTable()
            End Get
        End Property

        ''' <summary>
        ''' Maps a row's Type text to an IntelliPrompt icon through GetTokenTypeEnum, and Udefined
        ''' maps to None. GetKeywordTooltip uses the name of the returned member as an image
        ''' resource.
        ''' </summary>
        Public Shared Function GetIconType(tokenType As String) As IconResource
            Select Case GetTokenTypeEnum(tokenType)
                Case TokenTypeEnum.Keyword : Return IconResource.KeywordText
                Case TokenTypeEnum.ExpressionOrOperator : Return IconResource.Operator
                Case TokenTypeEnum.AgregateFunction : Return IconResource.Agregate
                Case TokenTypeEnum.RegularFunction : Return IconResource.Method
                Case TokenTypeEnum.Constant : Return IconResource.Constant
                Case TokenTypeEnum.Snippet : Return IconResource.Template
                Case TokenTypeEnum.FieldName : Return IconResource.VaribleSmall
                Case TokenTypeEnum.SourceName : Return IconResource.DatabaseStores
                Case TokenTypeEnum.DataType : Return IconResource.Datatype
            End Select
            Return IconResource.None
        End Function

        ''' <summary>
        ''' Classifies completion-table rows by their Type text. The category picks the icon, the
        ''' tooltip wording, and which keywords FillSyntaxStates loads.
        ''' </summary>
        Public Enum TokenTypeEnum
            Udefined
            Keyword
            ExpressionOrOperator
            AgregateFunction
            RegularFunction
            Constant
            Snippet
            FieldName
            SourceName
            DataType
        End Enum

        ''' <summary>
        ''' Lower-cases the type, then matches both the descriptive types of resource tables and the
        ''' pattern-group keys of built tables. Unknown texts are sorted by suffix: "csv format
        ''' fields" gives FieldName, a text ending in "format source" gives SourceName, and any
        ''' other text ending in "function", such as "date function", gives RegularFunction.
        ''' Anything else is Udefined.
        ''' </summary>
        Public Shared Function GetTokenTypeEnum(tokenType As String) As TokenTypeEnum
            tokenType = tokenType.ToLower

            Select Case tokenType
                Case "query syntax", "reservedwordpaterngroup"
                    Return TokenTypeEnum.Keyword
                Case "expression", "logical operator", "operatortokenpaterngroup"
                    Return TokenTypeEnum.ExpressionOrOperator
                Case "aggregate function", "agregatefunctionpaterngroup"
                    Return TokenTypeEnum.AgregateFunction
                Case "function", "functionpaterngroup"
                    Return TokenTypeEnum.RegularFunction
                Case "constant"
                    Return TokenTypeEnum.Constant
                Case "code snippet"
                    Return TokenTypeEnum.Snippet
                Case "datatypepaterngroup"
                    Return TokenTypeEnum.DataType
                Case Else
                    If tokenType.EndsWith("format fields") Then
                        Return TokenTypeEnum.FieldName
                    ElseIf tokenType.EndsWith("format source") Then
                        Return TokenTypeEnum.SourceName
                    ElseIf tokenType.EndsWith("function") Then
                        Return TokenTypeEnum.RegularFunction
                    Else
                        Return TokenTypeEnum.Udefined
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Returns the declarations from the first row whose trimmed, upper-cased Keyword matches,
        ''' splitting a Code Insight cell into one variant per vbCrLf piece. An empty list means no
        ''' matching row or a DBNull cell; Nothing means there is no table.
        ''' </summary>
        Public Function GetFunctionVariants(keyword As String) As List(Of String)
            keyword = keyword.ToUpper()
            Dim fdTable = CodeComletionTable
            If (fdTable Is Nothing) Then Return Nothing
            Dim variants As New List(Of String)
            For i = 0 To fdTable.Rows.Count - 1
                Dim dr As DataRow = fdTable.Rows(i)
                If (dr("Keyword").ToString().Trim().ToUpper() = keyword) Then
                    If IsDBNull(dr.Item("Code Insight")) Then Exit For
                    Dim declarations As String() = dr("Code Insight").ToString().Split(vbCrLf)
                    variants.AddRange(declarations)
                    Exit For
                End If
            Next
            Return variants
        End Function

        ''' <summary>
        ''' Takes the text after the first '(' and before a final ')' and splits it at commas into
        ''' trimmed parameters, so "LEFT(text, count)" gives "text" and "count". Text without '('
        ''' returns Nothing. Every comma splits, even inside nested brackets: "F(a, G(b, c))" gives
        ''' "a", "G(b" and "c)".
        ''' </summary>
        Public Shared Function GetFunctionParameters(func As String) As List(Of String)
            If (func.IndexOf("(") >= 0) Then
                func = func.Substring(func.IndexOf("(") + 1).Trim()
                If (func.EndsWith(")")) Then
                    func = func.Remove(func.Length - 1)
                End If

                Dim parameters As String() = func.Split(",")
                ' Split always returns at least one element, so any text containing '(' yields a
                ' list.
                If (parameters.Length > 0) Then
                    Dim result As New List(Of String)()
                    For Each parameter As String In parameters
                        result.Add(parameter.Trim())
                    Next
                    Return result
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Renders one completion-table row as tooltip markup: an icon, the type label in blue, the
        ''' keyword or declaration in black, the description in green and an optional example in
        ''' teal. With parameterIndex 1 and a declaration "LEFT(text, count)", the line reads "LEFT
        ''' (text, count )" with LEFT and count in bold. An index past the last parameter bolds no
        ''' parameter.
        ''' </summary>
        Public Shared Function GetKeywordTooltip(dr As DataRow, Optional parameterIndex As Integer = -1) As String
            Dim keywordType As String = dr("Type").ToString
            ' Pattern-group keys from built tables become readable labels. Type texts from
            ' resource tables are kept as written.
            Select Case keywordType.ToLower
                Case "reservedwordpaterngroup"
                    keywordType = "Reserved keyword"
                Case "operatortokenpaterngroup"
                    keywordType = "Operator"
                Case "agregatefunctionpaterngroup"
                    keywordType = "Agregate function"
                Case "functionpaterngroup"
                    keywordType = "Function"
                Case "datatypepaterngroup"
                    keywordType = "Data type"
            End Select
            ' Escaped and bolded up front. This form is used as the signature head when parameters
            ' are listed, and is wrapped in bold again when the row has no declaration.
            Dim keyword As String = "<b>" & IntelliPrompt.EscapeMarkupText(dr("Keyword")) & "</b>"
            Dim description As String = IntelliPrompt.EscapeMarkupText(dr("Description").ToString)
            Dim example As String = IntelliPrompt.EscapeMarkupText(dr("Example").ToString)
            Dim Implementation As String = dr("Code Insight").ToString.Trim

            Dim keyTokenType As TokenTypeEnum = GetTokenTypeEnum(keywordType)

            ' A declaration with no parameter index shows the whole escaped declaration in bold in
            ' place of the bare keyword.
            If Implementation <> "" Then
                If (parameterIndex >= 0) Then
                    Dim parameters As List(Of String) = GetFunctionParameters(Implementation)
                    If parameters IsNot Nothing Then
                        ' will display the decoration with the current parameter being displayed bold
                        Dim sb As New Text.StringBuilder()
                        sb.Append(keyword)
                        sb.Append(" (")
                        For i = 0 To parameters.Count - 1
                            If (i > 0) Then sb.Append(", ")
                            If (parameterIndex = i) Then sb.Append("<b>")
                            sb.Append(IntelliPrompt.EscapeMarkupText(parameters(i)))
                            If (parameterIndex = i) Then sb.Append("</b>")
                        Next
                        sb.Append(" )")

                        keyword = sb.ToString()
                    End If
                Else
                    keyword = "<b>" & IntelliPrompt.EscapeMarkupText(Implementation) & "</b>"
                End If
            Else
                keyword = "<b>" & keyword & "</b>"
            End If

            Dim sbTT As New Text.StringBuilder
            ' The img source names the IconResource member through ToString("G"), for example
            ' resource:Method for a function row.
            sbTT.Append("<img src=""resource:" & GetIconType(keywordType).ToString("G") & """ align=""absbottom""/> ")
            Dim ExampleStr As String = "Example: "
            ' Constants and snippets swap their description for a note about where their values
            ' are managed. Field rows are relabelled "Data field" and prefix their example with
            ' "Type: " instead of "Example: ".
            Select Case keyTokenType
                Case TokenTypeEnum.Constant
                    description = "See the value in Manage Constants"
                Case TokenTypeEnum.Snippet
                    description = "This is a code snippet. See the value in Manage Code Snippets"
                Case TokenTypeEnum.FieldName
                    keywordType = "Data field"
                    ExampleStr = "Type: "
                Case TokenTypeEnum.SourceName
                    keywordType = "Data source"
            End Select

            ' The prefix is added only when the row has an example, so an empty example produces
            ' no teal line at all.
            If example <> "" Then example = ExampleStr & example
            ' The type label is escaped here, while keyword already holds markup and description
            ' and example were escaped when read.
            sbTT.Append(String.Format("<span style=""color: blue;"">{0}</span>&nbsp;&nbsp;", IntelliPrompt.EscapeMarkupText(keywordType)))
            sbTT.Append(String.Format("<span style=""color: black;"">{0}</span><br />", keyword))
            sbTT.Append(String.Format("<span style=""color: green;"">{0}</span><br />", description))
            If example <> "" Then
                sbTT.Append(String.Format("<span style=""color: teal;"">{0}</span>", example))
            End If

            Return sbTT.ToString

        End Function

        ''' <summary>
        ''' Copies every table keyword whose Type falls in the given category into a lexer pattern
        ''' group, upper-cased, optionally clearing the group first. There is no check for patterns
        ''' already in the group, so calling it twice without bDeleteCurrent adds each keyword
        ''' twice.
        ''' </summary>
        Public Sub FillSyntaxStates(paternsGroup As LexicalPatternGroup, tokenTypesToAdd As TokenTypeEnum, bDeleteCurrent As Boolean)
            If bDeleteCurrent Then paternsGroup?.Clear()
            Dim codeComletionTable As DataTable = Me.CodeComletionTable
            If codeComletionTable IsNot Nothing Then
                For Each dr As DataRow In codeComletionTable.Rows
                    If GetTokenTypeEnum(dr("Type").ToString) = tokenTypesToAdd Then
                        Dim kword As String = IntelliPrompt.EscapeMarkupText(dr("Keyword")).ToString.ToUpper
                        paternsGroup.Add(New LexicalPattern(kword))
                    End If
                Next
            End If
        End Sub

    End Class

End Namespace
