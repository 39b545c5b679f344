''' <summary>
''' Exception built on GlobalExcStackReportingException whose constructors, except the parameterless
''' one, write an error to CommonServiceProviders.Logger as the exception is created. When given
''' only an inner exception, it takes that exception's message as its own.
''' </summary>
Public Class LogparserCustomPluginException
    Inherits Services.GlobalExcStackReportingException

    Public Sub New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
        CommonServiceProviders.Logger.Error(message, Nothing)
    End Sub

    Public Sub New(innerException As Exception)
        MyBase.New(innerException.Message, innerException)
        CommonServiceProviders.Logger.Error(innerException.Message, Nothing)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
        CommonServiceProviders.Logger.Error(message, innerException)
    End Sub


End Class
