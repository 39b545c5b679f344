' Exception handler that adds nothing of its own to BaseExceptionHandlers; it only passes its
' construction on, either with or without a user message service.
Imports AlreLor.Services.UserMessages
Imports AlreLor.Services.ExceptionHandlers
Namespace Services.UI.ExceptionHandlers
    Public Class XtraGridViewExceptionHandler
        Inherits BaseExceptionHandlers


        Public Sub New()
            MyBase.New()

        End Sub

        Public Sub New(UserMessageService As IUserMessagesService)
            MyBase.New(UserMessageService)
        End Sub




    End Class
End Namespace
