' Walks InnerException chains recursively to return the innermost exception, or the innermost one
' of a given type.
Imports System.Runtime.CompilerServices

Namespace Extensions
    Public Module ExceptionExtensions
        <Extension()>
        Public Function Unwrap(Of T As Class)(exception As Exception) As T
            ' A deeper match wins over this one, and Nothing means no exception in the chain is a
            ' T.
            Return If(If(exception.InnerException Is Nothing, Nothing, Unwrap(Of T)(exception.InnerException)),
              TryCast(exception, T))
        End Function

        <Extension()>
        Public Function Unwrap(exception As Exception) As Exception
            Return If(If(exception.InnerException Is Nothing, Nothing, Unwrap(exception.InnerException)),
              exception)
        End Function
    End Module
End Namespace
