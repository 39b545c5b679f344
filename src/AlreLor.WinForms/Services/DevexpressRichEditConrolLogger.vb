' Renders log entries as HTML in a DevExpress rich edit control. Write prefixes each entry with
' its level and a timestamp and picks a colored Append*Line method by level. Every Append variant
' HTML-encodes its text through StringToHTML and hands it to AppendLog, which reads the single
' control field on every call.
Imports System.Net
Imports DevExpress.XtraRichEdit
Imports AlreLor.Services
Imports AlreLor.Services.Logging

Namespace Services

    Public Class DevexpressRichEditConrolLogger
        Inherits LoggerBase
        Private RichEditControl1 As RichEditControl
        ''' <summary>
        ''' Replacing the control redirects later output. A queued append reads the field when it
        ''' runs, so it writes to whichever control is set at that moment.
        ''' </summary>
        Public Property RichEditControl As RichEditControl
            Get
                Return RichEditControl1
            End Get
            Set(value As RichEditControl)
                RichEditControl1 = value
            End Set
        End Property
        Sub New(RichEditControl As RichEditControl)
            Me.RichEditControl1 = RichEditControl
        End Sub

        ''' <summary>
        ''' When the field is Nothing, the null-conditional checks yield Nothing, the If treats that
        ''' as false, and the text is dropped; a disposing or disposed control is skipped the same
        ''' way. The append and the scroll to the caret go together as one lambda passed to
        ''' CallOnUIThread.
        ''' </summary>
        Private Sub AppendLog(text As String)
            If Not RichEditControl1?.Disposing AndAlso Not RichEditControl1?.IsDisposed Then
                RichEditControl1?.CallOnUIThread(Sub()
                                                     Me.RichEditControl1.Document.AppendHtmlText(text)
                                                     Me.RichEditControl1.ScrollToCaret()
                                                 End Sub)
            End If
        End Sub

        ''' <summary>
        ''' Encoding comes first so markup in log text shows literally, then Windows line breaks
        ''' become HTML breaks: "a&lt;b" CRLF "c" becomes "a&amp;lt;b&lt;br /&gt;c". A lone LF is
        ''' left as it is.
        ''' </summary>
        Private Function StringToHTML(ByVal s As String) As String
            Return WebUtility.HtmlEncode(s).Replace(ControlChars.CrLf, "<br />")
        End Function

        Public Sub Append(text As String)
            AppendLog(StringToHTML(text))
        End Sub

        ''' <summary>
        ''' Each *Line variant follows its text with two breaks, leaving a blank line between
        ''' entries.
        ''' </summary>
        Public Sub AppendLine(text As String)
            AppendLog(StringToHTML(text))
            AppendLog("<br /><br />")
        End Sub

        Public Sub AppendError(text As String)
            AppendLog($"<div style='color: red'>{StringToHTML(text)}</div>")
        End Sub

        Public Sub AppendErrorLine(text As String)
            AppendError(text)
            AppendLog("<br /><br />")
        End Sub
        Public Sub AppendFatal(text As String)
            AppendLog($"<div style='color: magenta; font-weight: bold;'>{StringToHTML(text)}</div>")
        End Sub

        Public Sub AppendFatalLine(text As String)
            AppendFatal(text)
            AppendLog("<br /><br />")
        End Sub

        Public Sub AppendWarning(text As String)
            AppendLog($"<div style='color: #FF9900'>{StringToHTML(text)}</div>")
        End Sub

        Public Sub AppendWarningLine(text As String)
            AppendWarning(text)
            AppendLog("<br /><br />")
        End Sub

        Public Sub AppendDebug(text As String)
            AppendLog($"<div style='color: gray'>{StringToHTML(text)}</div>")
        End Sub

        Public Sub AppendDebugLine(text As String)
            AppendDebug(text)
            AppendLog("<br /><br />")
        End Sub

        Public Sub AppendHighlight(text As String)
            AppendLog($"<div style='color: green'>{StringToHTML(text)}</div>")
        End Sub

        Public Sub AppendHighlightLine(text As String)
            AppendHighlight(text)
            AppendLog("<br /><br />")
        End Sub

        Public Overrides Sub Write(type As ILogger.MessageType, Message As String, Optional [Exception] As Exception = Nothing)
            Try
                ' A warning reads "WARNING: ", then the local time as yyyy-MM-dd HH:mm:ss, then
                ' the message as PrepareMessage builds it from the message and exception.
                Dim text As String = $"{type.ToString().ToUpper()}: {DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")} {PrepareMessage(type, Message, [Exception])}"
                Select Case type
                    Case ILogger.MessageType.Debug
                        AppendDebugLine(text)
                    Case ILogger.MessageType.Information
                        AppendLine(text)
                    Case ILogger.MessageType.Warning
                        AppendWarningLine(text)
                    Case ILogger.MessageType.Error
                        AppendErrorLine(text)
                    Case ILogger.MessageType.Fatal
                        AppendFatalLine($"***** {text}")
                    ' None writes nothing; any other unlisted level gets the plain Information
                    ' style.
                    Case ILogger.MessageType.None
                    Case Else
                        AppendLine(text)
                End Select
            Catch ex As Exception
                ' A failure while logging is swallowed and is rethrown only when a debugger is
                ' attached.
                If Diagnostics.Debugger.IsAttached Then Throw
            End Try
        End Sub

    End Class

End Namespace
