' Provides static text helpers for several jobs: masking lines that carry credentials, expanding
' include-file directives recursively, turning wildcard or plain search text into a Regex, and
' parsing name: value lines, plus small string utilities. Import expansion is the only part with
' state. It records the chain of files being expanded in a per-thread set, so a file that imports
' itself, directly or through others, produces an error line instead of endless recursion. The
' remaining methods keep nothing between calls.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Text

Namespace TextUtils
Public Class TextHelpers

    ''' <summary>
    ''' ThreadStatic, so each thread has its own set and it starts as Nothing on every thread;
    ''' ProcessImportText creates it on first use, and it only holds files on the current recursion
    ''' path.
    ''' </summary>
    <ThreadStatic> Private Shared _importsInProgress As HashSet(Of String)


    ''' <summary>
    ''' Masks some sensitive information by removing sensitive lines
    ''' </summary>
    Public Shared Function MaskSensitiveInformation(input As String, Optional ByVal MaskText As String = "**** THE LINE IS REMOVED. MAY CONTAIN SENSITIVE INFORMATION ****") As String


        '-- passwords
        input = Regex.Replace(input, "^.*pwd\s*=.*;.*$", maskText, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        ' A line is replaced when password follows the start of the line or a non-word character
        ' and is itself followed by a non-word character, so "db password=x" is masked but
        ' "mypassword=x" is not.
        input = Regex.Replace(input, "^(?:.*[^\w])?password[^\w].*$", maskText, RegexOptions.IgnoreCase Or RegexOptions.Multiline)

        '--remove usernames and passwords from connectionstrings
        input = Regex.Replace(input, "(?<g1>\w+:\/\/)\S+?@(?<g2>\S+)", "$1$2")
        input = Regex.Replace(input, "^.*((file|gopher|news|nntp|telnet|http|ftp|https|ftps|sftp|s3)://)+[^:]*:([^@]*)@.*?$", MaskText, RegexOptions.IgnoreCase Or RegexOptions.Multiline)

        Return input
    End Function


    ''' <summary>
    ''' Processes certain commands for file imports... (re commenting, import file, etc)
    ''' </summary>
    Public Shared Function ProcessImportText(input As String, comment As String) As String
        ' CRLF is listed first so a Windows line break splits once instead of leaving an empty
        ' entry between CR and LF.
        Dim inputLines() As String = input.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)

        Dim fileContents As New Text.StringBuilder

        ' Regex.Escape protects the comment token, including a # that IgnorePatternWhitespace
        ' would otherwise read as a pattern comment. With comment "--", the line "-- include_file:
        ' common.sql" gives kwrd include_file and val common.sql.
        Dim Pattern As New Regex("^\s*" & Regex.Escape(comment) & "\s*(?<kwrd>INCLUDE[\s|_]{0,1}FILE|INSERT[\s|_]{0,1}FILE|IMPORT[\s|_]{0,1}FILE)\s*[\:|\=]\s*(?<val>.*)$", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture Or RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)

        For Each line As String In inputLines
            Dim matches = Pattern.Matches(line)
            ' The directive line itself stays in the output, and the imported text is appended
            ' right after it.
            fileContents.AppendLine(line.Trim(ControlChars.Cr, ControlChars.Lf))

            If matches.Count > 0 Then
                ' Dropping underscores and spaces maps INCLUDE FILE, INCLUDE_FILE and INCLUDEFILE
                ' to the same keyword.
                Dim keyword As String = matches(0).Groups("kwrd").Value.ToString.ToUpper.Replace("_", "").Replace(" ", "")
                Dim value As String = matches(0).Groups("val").Value.ToString

                If keyword = "INSERTFILE" OrElse keyword = "IMPORTFILE" OrElse keyword = "INCLUDEFILE" Then
                    Dim filePath As String = value?.Trim
                    If Not String.IsNullOrWhiteSpace(filePath) Then
                        Try
                            Try
                                If Not Path.IsPathRooted(filePath) Then
                                    ' Relative paths resolve under an Imports folder in the user
                                    ' documents folder. If that cannot be built, for example when
                                    ' no context is available, the exception is swallowed and the
                                    ' relative path is used as is.
                                    filePath = Path.Combine(Path.Combine(CommonServiceProviders.AppContext?.UserDocsFolder, "Imports"),filePath)
                                End If
                            Catch ex As Exception
                            End Try
                            If _importsInProgress Is Nothing Then _importsInProgress = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                            ' The set holds only ancestors of the current import. So when A
                            ' imports B and B imports A, the inner A fails, and the error line
                            ' ends up in B's expanded text.
                            If Not _importsInProgress.Add(filePath) Then Throw New ApplicationException("Circular import detected")
                            Dim importContent As String = Nothing
                            Try
                                importContent = InputOutput.StreamFactory.ReadAllText(filePath )
                                importContent = ProcessImportText(importContent, comment)
                            Finally
                                ' Removing in Finally lets a sibling directive import the same
                                ' file again and keeps the set correct after a read failure.
                                _importsInProgress.Remove(filePath)
                            End Try
                            ' AppendLine after content that already ends with a line break leaves
                            ' a blank line after each import.
                            fileContents.AppendLine(importContent)
                        Catch ex As Exception
                            ' Any failure, including a circular import, becomes one
                            ' comment-prefixed line; CRLF pairs in the message become ; to keep it
                            ' on that line.
                            fileContents.AppendLine($"{comment} ERROR: importing external content '{value}'. Error: {ex.Message.Replace(ControlChars.CrLf, ";")}")
                        End Try
                    End If
                End If
            End If
        Next
        ' Every line, imported or not, ends with Environment.NewLine in the result, including the
        ' last one.
        Return fileContents.ToString
    End Function

    Public enum SearchMethod
        PlainText
        Wildcards
        SimpleWildcards
        Regex
    End Enum

    ''' <summary>
    ''' Commons Regex Matching.
    ''' </summary>
    Public Shared Function BuildRegexFromWildCardPattern(pattern As String, matchCase As Boolean, matchWhole As Boolean, searchMethod As SearchMethod, singleline As Boolean) As Regex
        '--use regular expression tool to create reg expression from our pattern
        Dim pat As String
        Select Case searchMethod
            ' Here * becomes the lazy .*? and ? becomes any one character. A backslash may escape
            ' only \, * or ?, and everything else is escaped literally. For a\*b?c the result is
            ' a\*b.c, while a trailing or unknown escape throws.
            Case searchMethod.Wildcards
                Using iterator As CharEnumerator = pattern.GetEnumerator
                    Dim builder As New StringBuilder
                    Do While iterator.MoveNext
                        Select Case iterator.Current
                            Case "*"c
                                builder.Append(".*?")
                            Case "?"c
                                builder.Append(".")

                            Case Else
                                If iterator.Current = "\"c Then
                                    If Not iterator.MoveNext Then
                                        Throw New ApplicationException("Invalid escape sequence ""\""")
                                    ElseIf Not New Char() {"\"c, "*"c, "?"c}.Contains(iterator.Current) Then
                                        Throw New ApplicationException(String.Format("Invalid escape sequence ""\{0}""", iterator.Current))
                                    End If
                                End If
                                builder.Append(Regex.Escape(New String(iterator.Current, 1)))
                        End Select
                    Loop
                    pat = builder.ToString
                End Using
            ' This mode also takes % as any run of characters and has no escape sequence, so a
            ' literal * or ? cannot be searched for.
            Case searchMethod.SimpleWildcards
                Using iterator As CharEnumerator = pattern.GetEnumerator
                    Dim builder As New StringBuilder
                    Do While iterator.MoveNext
                        Select Case iterator.Current
                            Case "%"c, "*"c
                                builder.Append(".*?")
                            Case "?"c
                                builder.Append(".")
                            Case Else
                                builder.Append(Regex.Escape(New String(iterator.Current, 1)))
                        End Select
                    Loop
                    pat = builder.ToString
                End Using

            Case searchMethod.Regex
                pat = pattern

            Case Else
                ' PlainText lands here as well, searching for the pattern as literal text.
                pat = Regex.Escape(pattern) 'we are searching a plain string
        End Select

        ' Anchoring makes the pattern cover the whole input, so a lazy .*? must still reach the
        ' end.
        If matchWhole = True Then pat = "^" & pat & "$"

        '--now, create the regular expression....
        Dim Compatible As RegexOptions = RegexOptions.Compiled
        ' Singleline lets . and .*? cross line breaks, so a wildcard can span lines.
        If singleline Then Compatible = Compatible Or RegexOptions.Singleline
        If Not matchCase Then Compatible = Compatible Or RegexOptions.IgnoreCase

        Dim rgTemp As Regex
        Try
            ' A construction error, in practice from Regex mode input, is rethrown as
            ' ApplicationException without the original as inner exception.
            rgTemp = New Regex(pat, Compatible)
        Catch
            Throw New ApplicationException("Regular expression parsing error occurred")
        End Try
        Return rgTemp

    End Function

    Public Shared Sub ParseConfig(text As String, handleNameValuePair As Action(Of String, String))
        Using reader As New StringReader(text)
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Return
                line = line.Trim()
                If line <> String.Empty Then
                    Dim separatorIndex As Integer = line.IndexOf(":"c)
                    If separatorIndex <> -1 Then
                        handleNameValuePair.Invoke(line.Substring(0, separatorIndex).Trim(), line.Substring(separatorIndex + 1).Trim())
                    End If
                End If
            Loop
        End Using
    End Sub

    Public Shared Function AddSubTitle(title As String, subTitle As String) As String
        ' Produces the form RemoveSubTitle expects: Report and Draft give "Report (Draft)".
        Return String.Format("{0} ({1})", title, subTitle)
    End Function

    Public Shared Function RemoveSubTitle(title As String, subTitle As String) As String
        ' Reverses AddSubTitle: "Report (Draft)" with subtitle Draft returns Report. Input not
        ' ending in exactly that suffix, case included, or with nothing before it, comes back
        ' unchanged.
        Return Regex.Replace(title, "^(.+) \(" & Regex.Escape(subTitle) & "\)$", "$1")
    End Function

    Public Shared Function CompactWhitespaces(input As String) As String
        ' Any run of whitespace, including line breaks and tabs, becomes one space; leading and
        ' trailing runs stay as a single space rather than being removed.
        Return Regex.Replace(input, "\s+", " ")
    End Function

    Public Shared Function Contains(input As String, value As String) As Boolean
        ' Uses an ordinal ignore-case comparison; an empty value returns True since IndexOf finds
        ' it at 0.
        Return input.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Public Shared Function EnsureWindowsLineBreaks(text As String) As String
        ' Only an LF not preceded by CR becomes CRLF, so existing CRLF pairs are kept and a lone
        ' CR is left alone.
        Return Regex.Replace(text, "(?<!\r)\n", ControlChars.NewLine)
    End Function

    Public Shared Function Replace(input As String, token As String, replaceWith As String) As String
        ' The token is escaped and matched case-insensitively. Each $ in the replacement is
        ' doubled, so text like $1 is inserted literally rather than as a group reference.
        Return New Regex(Regex.Escape(token), RegexOptions.IgnoreCase).Replace(input, replaceWith.Replace("$", "$$"))
    End Function


    ''' <summary>
    ''' Simple version of the trim function that does a null check and returns an empty string instead of Nothing / Null.  Prevents needing a lot of if NOT string.empty then condiditons
    ''' </summary>
    Public Shared Function Trim(text As String) As String
        ' Nothing becomes an empty string rather than a null result.
        Return If(text?.Trim(), String.Empty)
    End Function

    Public Shared Function UnescapeRnt(text As String) As String
        ' Only the two-character sequences \\, \r, \n and \t become backslash, CR, LF and tab.
        ' Matching runs left to right, so in \\n the leading \\ is consumed first and the n stays
        ' a letter.
        Return Regex.Replace(text, "\\[\\rnt]", (Function(match) Regex.Unescape(match.Value)))
    End Function


End Class
End Namespace
