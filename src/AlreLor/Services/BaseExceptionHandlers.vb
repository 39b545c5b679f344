Imports AlreLor.Services.RunningApplication
Imports AlreLor.Services.UI

Namespace Services.UserMessages
    ''' <summary>
    ''' The service that shows messages to the user: the message boxes.
    ''' </summary>
    Public Interface IUserMessagesService
        Inherits IMessageBoxes
    End Interface
End Namespace

Namespace Services.ExceptionHandlers
    ''' <summary>
    ''' Base of the exception handlers: logs exceptions and shows them to the user.
    ''' </summary>
    Public Class BaseExceptionHandlers
        Inherits ExceptionHandlersWithMsgBoxes

        Public ReadOnly Property UserMessages As UserMessages.IUserMessagesService

        Public Sub New()
        End Sub

        Public Sub New(userMessageService As UserMessages.IUserMessagesService)
            UserMessages = userMessageService
        End Sub
    End Class
End Namespace
