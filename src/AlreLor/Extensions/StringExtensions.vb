Imports System.Runtime.CompilerServices
Imports System.Text

Imports AlreLor.Utilities

Namespace Extensions
    Public Module StringExtensions
        <Extension()>
        Public Function Truncate(value As String, maxLength As Integer) As String
            If String.IsNullOrEmpty(value) Then
                Return value
            End If
            ' A negative maxLength makes Substring throw.
            Return If((value.Length <= maxLength), value, value.Substring(0, maxLength))
        End Function

        ''' <summary>
        ''' Truncates and left-pads the source string with a padding character up to the specified total width. Example: Dim newtext = text.PadTLeft(5, "0"c), newtext will have 5 chars starting with 0 if text wasn't long enough
        ''' </summary>
        <Extension()>
        Public Function PadTLeft(text As String, totalWidth As Integer, paddingChar As Char) As String
            ' Keeps the leftmost characters. Example: "12345678" with width 5 gives "12345", and
            ' "42" gives "00042".
            Return (If((text.Length > totalWidth), text.Substring(0, totalWidth), text)).PadLeft(totalWidth, paddingChar)
        End Function

        ''' <summary>
        ''' Truncates and right-pads the source string with a padding character up to the specified total width. Example: Dim newtext = text.PadTRight(5, "0"c), newtext will have 5 chars ending with 0 if text wasn't long enough
        ''' </summary>
        <Extension()>
        Public Function PadTRight(text As String, totalWidth As Integer, paddingChar As Char) As String
            ' Example: "42" with width 5 and '0' gives "42000".
            Return (If((text.Length > totalWidth), text.Substring(0, totalWidth), text)).PadRight(totalWidth, paddingChar)
        End Function

        ''' <summary>
        ''' Divides the string into whitespace-delimited words, then reconnects them into lines no longer than maxLineLength.
        ''' </summary>
        ''' <param name="text"></param>
        ''' <param name="maxLineLength"></param>
        <Extension()>
        Public Function WordWrap(text As String, maxLineLength As Integer) As String
            Return StringHelpers.WordWrap(text, maxLineLength)
        End Function

        ''' <summary>
        ''' Transforms MyCamelCase field name into My Camel Case field name
        ''' </summary>
        <Extension()>
        Public Function GetCapitalizedFieldName(text As String) As String
            Return StringHelpers.GetCapitalizedFieldName(text)
        End Function

        ''' <summary>
        ''' Replaces all charactes present in charsToReplace with the string replaceWith
        ''' </summary>
        ''' <param name="str"></param>
        ''' <param name="charsToReplace"></param>
        ''' <param name="replaceWith"></param>
        ''' <returns></returns>
        <Extension()>
        Public Function ReplaceAll(str As String, charsToReplace As Char(), replaceWith As String) As String
            ' Characters are replaced one after another, so later ones also hit text inserted
            ' earlier. Example: chars {"a"c, "b"c} with "ab" turn "a" into "aab".
            Dim outputString As String = str
            For Each character In charsToReplace
                outputString = outputString.Replace(character, replaceWith)
            Next

            Return outputString
        End Function

        ''' <summary>
        ''' Removes all characters not in [a-zA-Z0-9_] from the string
        ''' </summary>
        ''' <param name="str">The string to cleaned up</param>
        ''' <returns>A string containing only alphanumeric characters and underscores</returns>
        ''' <remarks>
        ''' This extension method is handy for cleaning up and normalizing
        ''' user input.
        ''' </remarks>
        <Extension()>
        Public Function RemoveSpecialCharactersAndSpaces(str As String) As String
            Dim sb = New StringBuilder(str.Length + 20)
            For Each c As Char In str
                ' Only ASCII letters and digits count. Accented letters and other scripts are
                ' removed.
                If (c >= "0"c AndAlso c <= "9"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse c = "_"c Then
                    sb.Append(c)
                End If
            Next
            Return sb.ToString()
        End Function

        <Runtime.CompilerServices.Extension>
        Public Function IsIn(source As String, values As String(), Optional CaseSensitive As Boolean = True) As Boolean
            For Each param In values
                ' IIf evaluates both options and returns Object, hence the CType. The comparison
                ' uses the current culture.
                If String.Equals(source, param, CType(IIf(CaseSensitive, StringComparison.CurrentCulture, StringComparison.CurrentCultureIgnoreCase), StringComparison)) Then
                    Return True
                End If
            Next

            Return False
        End Function

        <Runtime.CompilerServices.Extension>
        Public Function ToCapitalizedFieldName(name As String) As String
            Dim sb = New StringBuilder()

            For i As Integer = 0 To name.Length - 1
                ' A space goes only before an uppercase letter or digit that follows a lowercase
                ' letter. "Value10" gives "Value 10", and "HTMLParser" stays unchanged.
                If i > 0 AndAlso (Char.IsUpper(name(i)) Or Char.IsNumber(name(i))) AndAlso Char.IsLower(name(i - 1)) Then
                    sb.Append(" ")
                    sb.Append(name(i))
                Else
                    sb.Append(name(i))
                End If
            Next
            Return sb.ToString()
        End Function

        ' C Sharp style
        <Runtime.CompilerServices.Extension>
        Public Function UnescapeCS(text As string) As string
            Return StringFromCSharp.StringFromCSharpLiteral(text)
        End Function

        ''' <summary>
        ''' Truncates (and possibly adds ellipsis) a string to be displayed.
        ''' If the text is shorter than maxlen, the exact string is returned,
        ''' else the text is shortended to the first whitespace before maxlen.
        ''' </summary>
        ''' <param name="text">The string to display.</param>
        ''' <param name="maxlength">Maximal length of the returned string.</param>
        ''' <returns></returns>
        ''' 
        <Extension()>
        Public Function TruncateForDisplay(text As String, maxlength As Integer, Optional addEllipsis As Boolean = True) As String
            Return StringHelpers.TruncateForDisplay(text, maxlength, addEllipsis)
        End Function

        ''' <summary>
        ''' Truncates (and possibly adds ellipsis) a string to be displayed.
        ''' If the text is shorter than maxlen, the exact string is returned,
        ''' else the text is shortended to the first whitespace before maxlen.
        ''' </summary>
        ''' <param name="text">The string to display.</param>
        ''' <param name="maxlength">Maximal length of the returned string.</param>
        ''' <returns></returns>
        ''' 
        <Extension()>
        Public Function LimitForDisplay(text As String, maxlength As Integer, Optional addEllipsis As Boolean = True) As String
            Return StringHelpers.TruncateForDisplay(text, maxlength, addEllipsis)
        End Function

        <Extension()>
        Public Function ToPlainString(secureStr As Security.SecureString) As String
            ' NetworkCredential copies the secure content into an ordinary managed string.
            Return New System.Net.NetworkCredential(String.Empty, secureStr).Password
        End Function

        ''' <summary>
        ''' The returned SecureString is not made read-only, so callers can still change it.
        ''' </summary>
        <Extension()>
        Public Function ToSecureString(plainStr As String) As Security.SecureString
            Dim secureStr As New Security.SecureString
            secureStr.Clear()
            For Each c As Char In plainStr.ToCharArray
                secureStr.AppendChar(c)
            Next
            Return secureStr
        End Function
    End Module
End Namespace
