' Writes log messages into an output window control. Write builds one line from the upper-cased
' message type, the current time in "yyyy-MM-dd HH:mm:ss" form and the text from PrepareMessage.
' It then picks the append method and style from the message type. The window is passed to the
' constructor and can be swapped later through OutputWindow. Errors raised while writing are
' swallowed, except when a debugger is attached.
Imports AlreLor.Services
Imports AlreLor.WinFormsCS
Imports DevExpress.XtraBars.Docking2010.Views.Tabbed
Imports DevExpress.XtraBars.Docking2010.Views
Namespace Services
    Public Class DevexpressOutputWindowConrolLogger
        Inherits AlreLor.Services.Logging.LoggerBase


        ' Methods
        Public Sub New(OutputWindow As ucOutputWindow)
            m_OutputWindow = OutputWindow
        End Sub
        Public Property OutputWindow As ucOutputWindow
            Get
                Return m_OutputWindow
            End Get
            Set(value As ucOutputWindow)
                m_OutputWindow = value
            End Set
        End Property

        Private m_OutputWindow As ucOutputWindow


        Public Overloads Overrides Sub Write(type As AlreLor.Services.ILogger.MessageType, Message As String, Optional Exception As Exception = Nothing)
            Try

                ' An exception's Message is joined to the text after ": " before PrepareMessage
                ' sees it, so the exception detail goes through the same preparation as the text;
                ' the type and time prefix are added outside it.
                Dim Mes As String = (type.ToString.ToUpper & ": " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & PrepareMessage(type, Message & If(Exception Is Nothing, "", ": " & Exception.Message), Nothing))

                If String.IsNullOrEmpty(Mes) Then
                    Return
                End If

                Select Case type
                    Case ILogger.MessageType.Debug
                        m_OutputWindow.AppendDebugLine(Mes)
                    Case ILogger.MessageType.Information
                        m_OutputWindow.AppendInformationLine(Mes)
                    Case ILogger.MessageType.Warning
                        m_OutputWindow.AppendWarningLine(Mes)
                    Case ILogger.MessageType.Alert

                        m_OutputWindow.AppendLine(Mes, "RedBold")
                    Case ILogger.MessageType.Error
                        ' Error lines get a "***** " prefix in front of the type, so they stand
                        ' out even in the window's plain text.
                        m_OutputWindow.AppendErrorLine("***** " + Mes)
                    ' None matches here but has no body, so those messages are dropped and never
                    ' reach the Case Else default.
                    Case ILogger.MessageType.None
                    Case Else
                        m_OutputWindow.AppendLine(Mes)
                End Select
            Catch ex As Exception
                ' Rethrowing only under a debugger makes logging faults show up while debugging,
                ' while at run time a broken output window never breaks the caller that logged.
                If Debugger.IsAttached Then
                    Throw
                End If
            End Try
        End Sub


    End Class
End Namespace
