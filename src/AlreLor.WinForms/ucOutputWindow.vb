Imports System.Text
Imports System.Text.RegularExpressions
Imports DevExpress.XtraRichEdit
Imports AlreLor.Services

''' <summary>
''' The output window: a read-only rich text log that lines are appended to from any thread,
''' coloured by kind (debug grey, warning orange, error red, highlight green) or by a named
''' style, with optional masking of passwords and a logger that writes into it.
''' </summary>
Public Class ucOutputWindow
    Inherits DevExpress.XtraEditors.XtraUserControl

    Public WithEvents RichEditCtl As RichEditControl

    Private Shared ReadOnly m_SensitiveRegex As New Regex("(?<key>\b(password|pwd|passwd|secret|accesskey|apikey)\s*[=:]\s*)(?<value>""[^""]*""|'[^']*'|[^;\s,&]+)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Public Sub New()
        RichEditCtl = New RichEditControl() With {.Dock = DockStyle.Fill, .Name = "RichEditCtl", .ReadOnly = True}
        Me.Controls.Add(RichEditCtl)
        Me.Size = New Size(400, 200)
    End Sub

    ''' <summary>
    ''' When on, plain lines that start with ERROR or WARNING are coloured as errors and warnings.
    ''' </summary>
    Public Property EnableSyntaxHyghlighter As Boolean = True
    Public Property ScrollToCarretOnAppend As Boolean = True
    ''' <summary>
    ''' When on, values of password-like keys (password=..., pwd=...) are shown as ********.
    ''' </summary>
    Public Property MaskSensitiveInformation As Boolean = True
    ''' <summary>
    ''' When off, copying from the window is refused while the copy is not registered.
    ''' </summary>
    Public Property AllowCopyInTrial As Boolean = True
    Public Property AskToSaveDocumentOnClose As Boolean = False

    Public Property [ReadOnly] As Boolean
        Get
            Return RichEditCtl.ReadOnly
        End Get
        Set(value As Boolean)
            RichEditCtl.ReadOnly = value
        End Set
    End Property

    Public ReadOnly Property HtmlText As String
        Get
            Return RichEditCtl.HtmlText
        End Get
    End Property

    Public Function CreateLoggerService() As ILogger
        Return New Services.DevexpressOutputWindowConrolLogger(Me)
    End Function

    Public Sub ClearText()
        Me.CallOnUIThread(Sub() RichEditCtl.Text = "")
    End Sub

    Private Function Mask(text As String) As String
        If text Is Nothing Then Return ""
        If Not MaskSensitiveInformation Then Return text
        Return m_SensitiveRegex.Replace(text, "${key}********")
    End Function

    Private Shared Function GetStyleColor(style As String, ByRef bold As Boolean) As Color?
        bold = False
        If String.IsNullOrEmpty(style) Then Return Nothing
        Dim name As String = style
        If name.EndsWith("Bold", StringComparison.OrdinalIgnoreCase) Then
            bold = True
            name = name.Substring(0, name.Length - 4)
        End If
        Select Case name.ToLowerInvariant()
            Case "", "default", "normal", "information"
                Return Nothing
            Case "debug", "gray", "grey"
                Return Color.Gray
            Case "warning", "orange"
                Return Color.FromArgb(&HFF, &H99, &H0)
            Case "error", "red"
                Return Color.Red
            Case "fatal", "magenta"
                Return Color.Magenta
            Case "highlight", "green"
                Return Color.Green
            Case Else
                Dim c As Color = Color.FromName(name)
                If c.IsKnownColor Then Return c
                Return Nothing
        End Select
    End Function

    Private Shared Function RtfEscape(text As String) As String
        Dim sb As New StringBuilder()
        For Each ch As Char In text
            Select Case ch
                Case "\"c, "{"c, "}"c
                    sb.Append("\"c).Append(ch)
                Case ControlChars.Lf
                    sb.Append("\line ")
                Case ControlChars.Cr
                Case Else
                    If AscW(ch) > 127 OrElse AscW(ch) < 0 Then
                        sb.Append("\u").Append(CShort(AscW(ch))).Append("?"c)
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Appends the text in the named style (a colour name or a kind, optionally ending in
    ''' "Bold", for example "RedBold"); Nothing or "" appends it plain.
    ''' </summary>
    Public Sub Append(text As String, Optional style As String = Nothing)
        text = Mask(text)
        If EnableSyntaxHyghlighter AndAlso String.IsNullOrEmpty(style) Then
            If text.TrimStart().StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
                style = "Error"
            ElseIf text.TrimStart().StartsWith("WARNING", StringComparison.OrdinalIgnoreCase) Then
                style = "Warning"
            End If
        End If
        Dim bold As Boolean
        Dim styleColor As Color? = GetStyleColor(style, bold)
        Me.CallOnUIThread(Sub()
                              If styleColor.HasValue OrElse bold Then
                                  Dim c As Color = If(styleColor, Color.Black)
                                  Dim rtf As String = "{\rtf1\ansi{\colortbl;\red" & c.R & "\green" & c.G & "\blue" & c.B & ";}" &
                                                      If(styleColor.HasValue, "\cf1 ", "") & If(bold, "\b ", "") & RtfEscape(text) & If(bold, "\b0", "") & "}"
                                  RichEditCtl.Document.AppendRtfText(rtf)
                              Else
                                  RichEditCtl.Document.AppendText(text)
                              End If
                              If ScrollToCarretOnAppend Then RichEditCtl.ScrollToCaret()
                          End Sub)
    End Sub

    Public Sub AppendLine(Optional text As String = "", Optional style As String = Nothing)
        Append(text & vbCrLf, style)
    End Sub

    ''' <summary>
    ''' Appends an HTML fragment (links keep their text).
    ''' </summary>
    Public Sub AppendHtml(html As String)
        html = Mask(html)
        Me.CallOnUIThread(Sub()
                              RichEditCtl.Document.AppendHtmlText(html)
                              If ScrollToCarretOnAppend Then RichEditCtl.ScrollToCaret()
                          End Sub)
    End Sub

    Public Sub AppendHtmlLine(html As String)
        AppendHtml(html & "<br />")
    End Sub

    Public Sub AppendDebug(text As String)
        Append(text, "Debug")
    End Sub
    Public Sub AppendDebugLine(text As String)
        AppendLine(text, "Debug")
    End Sub
    Public Sub AppendInformation(text As String)
        Append(text, "Information")
    End Sub
    Public Sub AppendInformationLine(text As String)
        AppendLine(text, "Information")
    End Sub
    Public Sub AppendWarning(text As String)
        Append(text, "Warning")
    End Sub
    Public Sub AppendWarningLine(text As String)
        AppendLine(text, "Warning")
    End Sub
    Public Sub AppendError(text As String)
        Append(text, "Error")
    End Sub
    Public Sub AppendErrorLine(text As String)
        AppendLine(text, "Error")
    End Sub
    Public Sub AppendHighlight(text As String)
        Append(text, "Highlight")
    End Sub
    Public Sub AppendHighlightLine(text As String)
        AppendLine(text, "Highlight")
    End Sub

    ''' <summary>
    ''' Links in the output (open, e-mail, share, file location...) are handled by the program.
    ''' </summary>
    Private Sub RichEditCtl_HyperlinkClick(sender As Object, e As HyperlinkClickEventArgs) Handles RichEditCtl.HyperlinkClick
        Try
            e.Handled = True
            HelpersUI.HandleHyperLink(e.Hyperlink.NavigateUri)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ctrl+C and Ctrl+Insert are refused while copying is not allowed in an unregistered copy.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If Not AllowCopyInTrial AndAlso (keyData = (Keys.Control Or Keys.C) OrElse keyData = (Keys.Control Or Keys.Insert)) Then
            Dim registered As Boolean = If(GlobalProperties.AppContext?.Extensions?.License?.IsRegisteredProduct, False)
            If Not registered Then
                GlobalProperties.MessageBoxes?.ShowInfo("Copying from the output window is available in the registered version.", "")
                Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

End Class
