' Defines a dynamic outlining language for plain text files that folds comment, region and inline
' .Net script blocks and shows detailed hover tips for recognised tokens. On mouse hover,
' OnSyntaxEditorViewMouseHover calls GetQuickInfo, which reads the token text and asks
' GetTokenQuickInfo for key/value lines chosen by token key. GetQuickInfo then puts the raw text
' in front of those lines and turns line breaks into HTML breaks for the tooltip. For paths, URLs
' and IP addresses, GetQuickInfo also attaches a smart tag that carries the text and the tip. The
' other IntelliPrompt features report unsupported, and the line comment delimiter is neither reset
' nor serialized.
Imports System.Globalization
Imports System.Text
Imports Humanizer
Imports AlreLor.ApplicationBuildingBlocksVB
Imports AlreLor.Extensions
Imports AlreLor.WinForms.GlobalProperties
Imports ActiproSoftware.SyntaxEditor
Imports ActiproSoftware.SyntaxEditor.Addons.Dynamic

Namespace SyntaxEditor.Languages

    Public Class TextFileHighlighter
        Inherits DynamicOutliningSyntaxLanguage



#Region "fields"
        ''' <summary>
        ''' Holds which editor language this instance stands for; the property setter ignores an
        ''' assignment of the current value.
        ''' </summary>
        Private m_Language As ucLplTextEditor.Language = ucLplTextEditor.Language.TextFileHighlighter

        Private Const DefaultKeyValueQuickInfoFormat As String =
            "<span style=""color: teal;"">{0}</span>: <span style=""color: blue;"">{1}</span>"

        ''' <summary>
        ''' Used by the ISO week and days-in-month lines, so Gregorian rules apply whatever calendar
        ''' the current culture uses.
        ''' </summary>
        Private m_MyCalendar As New GregorianCalendar()
#End Region

#Region "Public properties"
        Public Property Language As ucLplTextEditor.Language
            Get
                Return m_Language
            End Get
            Set(value As ucLplTextEditor.Language)
                If value = m_Language Then Return

                m_Language = value
            End Set
        End Property

        Public Property InteliPromptFilePathSupport As Boolean = True
#End Region

#Region "Constructores"
        Public Sub New()
        End Sub


        ''' <summary>
        '''     Creates a major mode for syntax highlighting. This is a constructor used by
        '''     ActiproSoftware.SyntaxEditor.Addons.SyntaxLanguageDesigner when dynamically loading modes at design-time.
        ''' </summary>
        Public Sub New(key As String, secure As Boolean)
            MyBase.New(key, secure)
        End Sub

#End Region


#Region "Overrided methods"

        Public Overrides ReadOnly Property IntelliPromptCodeSnippetsSupported As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IntelliPromptQuickInfoSupported As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IntelliPromptMemberListSupported As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IntelliPromptParameterInfoSupported As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Token keys become paired outlining nodes. Each start key and its end key share one
        ''' outlining key, so a start is closed only by an end of the same kind; for example,
        ''' RegionStartToken opens Region and EndRegionStartToken closes it. Tokens with any other
        ''' key leave both ByRef outputs as passed in.
        ''' </summary>
        Public Overrides Sub GetTokenOutliningAction(tokenStream As TokenStream, ByRef outliningKey As String,
                                                     ByRef tokenAction As OutliningNodeAction)
            Dim token As IToken = tokenStream.Peek()

            Select Case token.Key
                Case "MultiLineCommentStartToken"
                    outliningKey = "MultiLineComment"
                    tokenAction = OutliningNodeAction.Start
                Case "MultiLineCommentEndToken"
                    outliningKey = "MultiLineComment"
                    tokenAction = OutliningNodeAction.[End]
                Case "RegionStartToken"
                    outliningKey = "Region"
                    tokenAction = OutliningNodeAction.Start
                Case "EndRegionStartToken"
                    outliningKey = "Region"
                    tokenAction = OutliningNodeAction.[End]
                Case "InlineDotNetScriptStartToken"
                    outliningKey = "Inline .Net script"
                    tokenAction = OutliningNodeAction.Start
                Case "InlineDotNetScriptEndToken"
                    outliningKey = "Inline .Net script"
                    tokenAction = OutliningNodeAction.[End]
            End Select
        End Sub


        Public Overrides Sub ResetLineCommentDelimiter()
            ' Do nothing
        End Sub


        Public Overrides Function ShouldSerializeLineCommentDelimiter() As Boolean
            ' This property is not supported
            Return False
        End Function

        Protected Overrides Sub OnDocumentAutomaticOutliningComplete(ByVal document As Document,
                                                                     ByVal e As DocumentModificationEventArgs)
            ' Do nothing
        End Sub

        Public Overrides Sub SetOutliningNodeCollapsedText(ByVal node As OutliningNode)
            ' Do nothing
        End Sub


#End Region

#Region "Quick Info"
        ''' <summary>
        ''' Escapes both parts before placing them in the teal/blue markup, so angle brackets or
        ''' ampersands in a path or number appear literally in the tooltip.
        ''' </summary>
        Private Function FormatQuickInfo(title As String, text As String) As String
            Return String.Format(DefaultKeyValueQuickInfoFormat, IntelliPrompt.EscapeMarkupText(title),
                                 IntelliPrompt.EscapeMarkupText(text))
        End Function

        ''' <summary>
        '''     Returns the member information tip text for the current position.
        ''' </summary>
        ''' <param name="syntaxEditor">The <see cref="ActiproSoftware.SyntaxEditor.SyntaxEditor" /> context.</param>
        ''' <returns>The member information tip text for the current position.</returns>
        Public Function GetQuickInfo(ByVal syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, ByRef token As TokenBase) As String
            ' Returns Nothing for a missing token, a DeafultToken or blank text. When
            ' GetTokenQuickInfo has nothing to say, it returns an empty string, which the hover
            ' handler also treats as no tip.
            Try
                If token Is Nothing OrElse token.Key = "DeafultToken" Then
                    Return Nothing
                End If

                Dim text As String = syntaxEditor.Document.GetTokenText(token)
                If String.IsNullOrWhiteSpace(text) Then Return Nothing
                Dim sb As New StringBuilder
                Dim tokenQuickInfo As String = GetTokenQuickInfo(syntaxEditor, token.Key, text)

                ' With no token-specific lines, any smart tag left from an earlier hover is
                ' removed and the builder stays empty, so the Text line never appears on its own.
                If String.IsNullOrEmpty(tokenQuickInfo) Then
                    syntaxEditor.IntelliPrompt.SmartTag.Clear()
                Else
                    ' This line uses the raw format string instead of FormatQuickInfo; only the
                    ' token text needs escaping, since the literal title Text has no markup
                    ' characters.
                    sb.AppendLine(String.Format(DefaultKeyValueQuickInfoFormat, "Text",
                                                IntelliPrompt.EscapeMarkupText(text)))
                    sb.AppendLine(tokenQuickInfo)
                End If

                ' On Windows, AppendLine ends each line with CR-LF. Trim drops the final break so
                ' the tip does not end in an empty line, and the remaining breaks become HTML line
                ' breaks.
                Dim result As String = sb.ToString().Trim().Replace(vbCrLf, "<br />")

                ' Only these token kinds get a smart tag, and only when there is tip text. The
                ' tag's Tuple holds the raw token text and the finished tip for whatever handles
                ' the tag's menu.
                If Not String.IsNullOrEmpty(result) AndAlso token.Key.IsIn({"IpAddress", "UrlToken", "SourceFilePathToken", "FilePathToken", "FilePathWithWildcards", "FolderPathToken"}, True) Then
                    Dim tag As New SmartTag("MouseHover_" & token.Key,
                                            GlobalImages.GetImage16x16("menu"),
                                            "Click here for more options for this token.") With {
                                                .Tag = New Tuple(Of String, String)(text, result)
                                            }

                    syntaxEditor.IntelliPrompt.SmartTag.Add(tag, token.TextRange)
                End If


                Return result
            Catch ex As Exception
                ' Any failure hides the tip, except while a debugger is attached, when the
                ' exception text is returned as the tip instead.
                If Debugger.IsAttached Then
                    Return String.Format(DefaultKeyValueQuickInfoFormat, "EXCEPTION IN QUICKINFO", ex.ToString())
                End If

                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Builds the token-specific lines by key. The builder is created only for keys handled
        ''' below, so an unknown key or an integer or date that fails to parse yields Nothing. A
        ''' RealNumber that fails to parse yields an empty string, because its builder is created
        ''' before parsing.
        ''' </summary>
        Private Function GetTokenQuickInfo(ByVal syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, ByVal key As String,
                                           ByVal text As String) As String
            Dim sb As StringBuilder = Nothing

            Try

                ' Numbers and date names are formatted in en-US regardless of the user's culture,
                ' while the date parsing below uses the current culture.
                Dim cultureInfo As CultureInfo = CultureInfo.GetCultureInfo("en-US")

                Select Case key
                    Case "ISO date", "Culture specific dates"
                        Dim dto As DateTime

                        ' Parsing is tried up to three times with the current culture: as typed,
                        ' then with commas turned into dots, then with dots turned into commas.
                        ' This lets a date written with either separator style still be read.
                        If DateTime.TryParse(text, dto) OrElse DateTime.TryParse(text.Replace(",", "."), dto) _
                            OrElse DateTime.TryParse(text.Replace(".", ","), dto) Then
                            sb = New StringBuilder()
                            ' Integer division maps months to quarters: August gives (8 - 1) \ 3 +
                            ' 1 = 3 and December gives 4. halfYear works the same way with 6,
                            ' giving 2 for August.
                            Dim quarter As Integer = (dto.Month - 1) \ 3 + 1
                            Dim halfYear As Integer = (dto.Month - 1) \ 6 + 1

                            sb.AppendLine(FormatQuickInfo("ISO Date", dto.ToString("yyyy-MM-dd",
                                                                                    CultureInfo.InvariantCulture)))

                            sb.AppendLine(FormatQuickInfo("Time", dto.ToString("T", cultureInfo)))
                            ' Humanize describes the date relative to the current moment, and the
                            ' result is put into sentence case.
                            sb.AppendLine(FormatQuickInfo("When", dto.Humanize().ApplyCase(LetterCasing.Sentence)))
                            sb.AppendLine(FormatQuickInfo("Long Date", dto.ToString("D", cultureInfo).ApplyCase(LetterCasing.Title)))
                            sb.AppendLine(FormatQuickInfo("Short Date", dto.ToString("d", cultureInfo)))
                            sb.AppendLine(FormatQuickInfo("Universal Sortable time", dto.ToString("u", cultureInfo)))
                            sb.AppendLine(FormatQuickInfo("RFC 1123", dto.ToString("R", cultureInfo)))
                            sb.AppendLine(FormatQuickInfo("Quarter", "Q" & quarter))
                            sb.AppendLine(FormatQuickInfo("Month Name",
                                                          dto.ToString("MMMM", cultureInfo).ApplyCase(
                                                              LetterCasing.Sentence)))
                            sb.AppendLine(FormatQuickInfo("Day of Week Name",
                                                          dto.ToString("dddd", cultureInfo).ApplyCase(
                                                              LetterCasing.Sentence)))
                            ' DayOfWeek counts Sunday as 0, so the number shown runs from 1 for
                            ' Sunday to 7 for Saturday.
                            sb.AppendLine(FormatQuickInfo("Day of Week", dto.DayOfWeek + 1))
                            sb.AppendLine(FormatQuickInfo("Day of Year", dto.DayOfYear))
                            ' ISO 8601 weeks start on Monday and week 1 holds the year's first
                            ' Thursday. FirstFourDayWeek alone gives 53 for a Monday to Wednesday
                            ' that already belongs to week 1 of the next year, so those days are
                            ' counted by a later day of their week.
                            sb.AppendLine(FormatQuickInfo("Week of Year ISO",
                                                          m_MyCalendar.GetWeekOfYear(If(dto.DayOfWeek >= DayOfWeek.Monday AndAlso dto.DayOfWeek <= DayOfWeek.Wednesday, dto.AddDays(3), dto),
                                                                                     CalendarWeekRule.FirstFourDayWeek,
                                                                                     DayOfWeek.Monday)))

                            sb.AppendLine(FormatQuickInfo("Days in Month", m_MyCalendar.GetDaysInMonth(dto.Year,
                                                                                                       dto.Month)))

                            sb.AppendLine(FormatQuickInfo("Is Leap Year", If(DateTime.IsLeapYear(dto.Year), "Yes", "No")))
                            ' IsDaylightSavingTime judges the parsed value by the local time
                            ' zone's rules.
                            sb.AppendLine(FormatQuickInfo("Is daylight saving time",
                                                          If(dto.IsDaylightSavingTime(), "Yes", "No")))
                        End If

                    Case "UrlToken"
                        sb = New StringBuilder()

                        sb.AppendLine(FormatQuickInfo("Url", "Yes"))
                        sb.AppendLine(
                            "<b>CTRL + click to follow link.</b> Right click to see more options.")
                    Case "GuidToken"
                        sb = New StringBuilder()

                        ' New Guid throws on malformed text. The outer Catch then adds an error
                        ' line to the builder already created here, so the tip shows only that
                        ' error.
                        Dim guidValue As New Guid(text)
                        sb.AppendLine(FormatQuickInfo("Guid", "Yes"))
                        sb.AppendLine(FormatQuickInfo("32 digits", guidValue.ToString("N")))
                        sb.AppendLine(FormatQuickInfo("Enclosed in braces", guidValue.ToString("B")))
                        sb.AppendLine(FormatQuickInfo("Hexadecimal values", guidValue.ToString("X")))

                    Case "IntegerToken", "IntegerToken2", "HexNumberToken"
                        Dim isValid As Boolean = False
                        Dim lng As Long = 0

                        ' HexNumberToken is read in base 16. For example, FF gives 255, shown
                        ' below as Formatted 255, Hex FF, Octal 377 and Binary 11111111. Invalid
                        ' hex text throws into the outer Catch.
                        If key = "HexNumberToken" Then
                            lng = Convert.ToInt64(text, 16)
                            isValid = True
                        ElseIf key = "IntegerToken" AndAlso (Long.TryParse(text, NumberStyles.Any, cultureInfo, lng) OrElse
                               Long.TryParse(text.Replace(",", ""), NumberStyles.Any, cultureInfo, lng)) Then
                            isValid = True
                        ElseIf Long.TryParse(text.Replace(".", ""), NumberStyles.Any, cultureInfo, lng) Then
                            isValid = True
                        End If

                        ' Exit Select leaves sb as Nothing, so a number that cannot be parsed
                        ' produces no tip at all.
                        If Not isValid Then Exit Select

                        sb = New StringBuilder()
                        sb.AppendLine(FormatQuickInfo("Integer", lng.ToString("0", cultureInfo)))
                        sb.AppendLine(FormatQuickInfo("Formatted", lng.ToString("#,##0", cultureInfo)))
                        sb.AppendLine(FormatQuickInfo("Words", lng.ToWords(cultureInfo).ApplyCase(LetterCasing.Sentence)))
                        sb.AppendLine(FormatQuickInfo("Is even", If(lng Mod 2L = 0, "Yes", "No")))
                        sb.AppendLine(FormatQuickInfo("Hex", lng.ToString("X")))
                        sb.AppendLine(FormatQuickInfo("Octal", Convert.ToString(lng, 8)))
                        sb.AppendLine(FormatQuickInfo("Binary", Convert.ToString(lng, 2)))

                        sb.AppendLine(FormatQuickInfo("Exponential", lng.ToString("E", cultureInfo)))

                        Dim value As Integer
                        ' Convert.ToInt32 throws for values outside the Int32 range. The empty
                        ' Catch then drops the Metric, Roman and Bytes lines, while the lines
                        ' already added stay.
                        Try
                            value = Convert.ToInt32(lng)
                            sb.AppendLine(FormatQuickInfo("Metric", value.ToMetric(True, False, 2).ApplyCase(LetterCasing.Title)))
                            ' ToRoman failures are caught separately, so only the Roman line is
                            ' lost. Math.Abs makes a negative number show the Roman form of its
                            ' magnitude.
                            Try
                                sb.AppendLine(FormatQuickInfo("Roman", Math.Abs(value).ToRoman()))
                            Catch
                                ' do nothing
                            End Try

                            sb.AppendLine(FormatQuickInfo("Bytes", value.Bytes().Humanize("0.##", cultureInfo)))
                        Catch ex As Exception
                        End Try
                    Case "RealNumber"

                        sb = New StringBuilder()
                        Dim rNumber As Double

                        If Double.TryParse(text, NumberStyles.Any, cultureInfo, rNumber) Then
                            sb.AppendLine(
                                FormatQuickInfo("Rounded on two decimals", rNumber.ToString("#,##0.00", cultureInfo)))

                            sb.AppendLine(FormatQuickInfo("Rounded Integer", Math.Round(rNumber, 0).ToString("0", cultureInfo)))
                            sb.AppendLine(FormatQuickInfo("Exponential", rNumber.ToString("E", cultureInfo)))
                            ' If Humanizer throws, the Metric and Bytes lines are dropped silently
                            ' and the three lines above remain.
                            Try
                                sb.AppendLine(FormatQuickInfo("Metric", rNumber.ToMetric(True, False, 2).ApplyCase(LetterCasing.Title)))
                                sb.AppendLine(FormatQuickInfo("Bytes", rNumber.Bytes().Humanize("0.##", cultureInfo)))
                            Catch ex As Exception
                            End Try
                        End If

                    Case "IpAddress"
                        sb = New StringBuilder()

                        sb.AppendLine(FormatQuickInfo("Token type", "IP Address"))

                        ' IPAddress.Parse throws on text it cannot read, and the outer Catch turns
                        ' that into an error line after the Token type line.
                        Dim ip = System.Net.IPAddress.Parse(text)
                        sb.AppendLine(FormatQuickInfo("Address Family", ip.AddressFamily.ToString()))
                        sb.AppendLine(FormatQuickInfo("Is IPv4 mapped to IPv6", ip.IsIPv4MappedToIPv6))
                        ip = Nothing

                    Case "SourceFilePathToken", "FilePathToken", "FilePathWithWildcards", "FolderPathToken"

                        sb = New StringBuilder()

                        ' The directory is taken from the full token text, so a source path that
                        ' carries a line suffix still yields the folder it names.
                        Dim dirName As String = IO.Path.GetDirectoryName(text)

                        sb.AppendLine(FormatQuickInfo("Directory name", dirName))

                        ' When the folder is missing, both existence lines read No and no
                        ' follow-link hint is added.
                        If Not IO.Directory.Exists(dirName) Then
                            sb.AppendLine(FormatQuickInfo("Directory exists", "No"))
                            sb.AppendLine(FormatQuickInfo("File exists", "No"))
                        Else
                            sb.AppendLine(FormatQuickInfo("Directory exists", "Yes"))
                            Dim path As String = Nothing
                            Dim lineNumber As String = Nothing

                            If key = "FilePathToken" Then
                                path = text
                            ElseIf key = "SourceFilePathToken" Then
                                path = text.Substring(0, text.LastIndexOf(":"))
                                lineNumber = text.Substring(text.LastIndexOf(" ") + 1).Trim()
                            Else
                                ' Wildcard and folder tokens name no single file, so File exists
                                ' reads No and path stays Nothing, which skips the file details.
                                sb.AppendLine(FormatQuickInfo("File exists", "No"))
                            End If

                            If Not String.IsNullOrEmpty(path) Then
                                Dim fileInfo As New IO.FileInfo(path)

                                sb.AppendLine(FormatQuickInfo("File exists", If(fileInfo.Exists, "Yes", "No")))
                                sb.AppendLine(FormatQuickInfo("File name", fileInfo.Name))
                                sb.AppendLine(FormatQuickInfo("Extension", fileInfo.Extension))

                                ' Size, times and attributes are shown only for an existing file.
                                ' Each time appears in u format followed by a humanized phrase
                                ' such as 2 hours ago.
                                If fileInfo.Exists Then
                                    sb.AppendLine(FormatQuickInfo("Size",
                                                                  fileInfo.Length.Bytes().Humanize(
                                                                      "0.##", cultureInfo) &
                                                                  " (" & fileInfo.Length.ToString("#,##0") &
                                                                  " total bytes)"))

                                    sb.AppendLine(FormatQuickInfo("Creation time",
                                                                  fileInfo.CreationTime.ToString("u") & " (" &
                                                                  fileInfo.CreationTime.Humanize().ApplyCase(LetterCasing.Sentence) & ")"))

                                    sb.AppendLine(FormatQuickInfo("Last access time",
                                                                  fileInfo.LastAccessTime.ToString("u") & " (" &
                                                                  fileInfo.LastAccessTime.Humanize().ApplyCase(LetterCasing.Sentence) & ")"))

                                    sb.AppendLine(FormatQuickInfo("Last write time",
                                                                  fileInfo.LastWriteTime.ToString("u") & " (" &
                                                                  fileInfo.LastWriteTime.Humanize().ApplyCase(LetterCasing.Sentence) & ")"))
                                    sb.AppendLine(FormatQuickInfo("Attributes", fileInfo.Attributes.ToString()))
                                End If
                            End If


                            If Not String.IsNullOrEmpty(lineNumber) Then
                                sb.AppendLine(FormatQuickInfo("File line No.", lineNumber))
                            End If
                            sb.AppendLine(
                                "<b>CTRL + click to follow link.</b> Right click to see more options.")
                        End If


                End Select
            Catch ex As Exception
                ' Lines gathered before the failure are kept, and the exception message is added
                ' as the final line.
                If sb Is Nothing Then sb = New StringBuilder()
                sb.AppendLine(FormatQuickInfo("Unexpected error", ex.Message))
            End Try

            If sb Is Nothing Then Return Nothing

            Return sb.ToString()
        End Function

        Protected Overrides Sub OnSyntaxEditorViewMouseHover(ByVal syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor,
                                                             ByVal e As EditorViewMouseEventArgs)
            Try
                ' Skips hovers that are not over a token, and hovers where a tooltip is already
                ' set, so text from another handler is not replaced.
                If e.HitTestResult.Token Is Nothing OrElse e.ToolTipText IsNot Nothing Then Return

                Dim token As TokenBase = e.HitTestResult.Token
                Dim text1 As String = GetQuickInfo(syntaxEditor, token)
                ' Blank results leave the tooltip unset, including the empty string GetQuickInfo
                ' returns for a token without details.
                If String.IsNullOrWhiteSpace(text1) Then Return
                e.ToolTipText = text1
            Catch ex As Exception
                'do nothing

            End Try
        End Sub

#End Region


    End Class


End Namespace
