Namespace Services
''' <summary>
''' An exception that puts itself on the global exception stack when it is created, so the next
''' error message can tell what happened underneath (for example inside a SQLite callback that
''' swallows the original exception). Nothing is pushed until a stack service is registered.
''' </summary>
Public Class GlobalExcStackReportingException
    Inherits Exception

    Public Shared Property GlobalExceptionStackService As IGlobalExceptionStack

    Public Sub New()
        MyBase.New()
        Report()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
        Report()
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
        Report()
    End Sub

    Private Sub Report()
        Dim svc = GlobalExceptionStackService
        If svc Is Nothing Then Return
        SyncLock svc.Exceptions
            svc.Exceptions.Push(Me)
        End SyncLock
    End Sub
End Class

''' <summary>
''' The process-wide exception stack; Register makes it the one GlobalExcStackReportingException
''' reports to.
''' </summary>
Public Class GlobalExceptionStack
    Implements IGlobalExceptionStack

    Public ReadOnly Property Exceptions As New Stack(Of Exception) Implements IGlobalExceptionStack.Exceptions

    Public Shared Sub Register()
        If GlobalExcStackReportingException.GlobalExceptionStackService Is Nothing Then
            GlobalExcStackReportingException.GlobalExceptionStackService = New GlobalExceptionStack()
        End If
    End Sub
End Class
End Namespace
