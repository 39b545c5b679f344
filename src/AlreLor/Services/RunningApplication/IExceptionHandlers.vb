' Contract for handling exceptions at three severities (application, debug and warning), each
' taking the exception alone or with a message.
Namespace Services.RunningApplication
Public Interface IExceptionHandlers
    Sub HandleAppException(ByVal exc As Exception)
    Sub HandleAppException(ByVal err As String, ByVal exc As Exception)

    Sub HandleDebugException(ByVal exc As Exception)
    Sub HandleDebugException(ByVal msgDebug As String, ByVal exc As Exception)

    Sub HandleWarningException(ByVal exc As Exception)
    Sub HandleWarningException(ByVal warn As String, ByVal exc As Exception)

End Interface
End Namespace
