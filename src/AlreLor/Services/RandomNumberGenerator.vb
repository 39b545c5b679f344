' Wraps one shared System.Random so that concurrent callers take turns: every member locks on the
' Random instance itself before drawing.
Namespace Services
''' <summary>
''' IRandomNumberGenerator over one System.Random; calls are serialized because Random is not
''' thread safe.
''' </summary>
Public Class RandomNumberGenerator
    Implements IRandomNumberGenerator

    Private ReadOnly m_Random As New Random()

    Public Function [Next]() As Integer Implements IRandomNumberGenerator.Next
        SyncLock m_Random
            Return m_Random.Next()
        End SyncLock
    End Function

    Public Function [Next](minValue As Integer, maxValue As Integer) As Integer Implements IRandomNumberGenerator.Next
        SyncLock m_Random
            ' As with Random, maxValue is exclusive: Next(1, 4) returns 1, 2 or 3.
            Return m_Random.Next(minValue, maxValue)
        End SyncLock
    End Function

    Public Function [Next](maxValue As Object) As Integer Implements IRandomNumberGenerator.Next
        SyncLock m_Random
            ' CInt throws when maxValue can't be converted and rounds halves to even, so 2.5
            ' becomes 2 and the result is 0 or 1.
            Return m_Random.Next(CInt(maxValue))
        End SyncLock
    End Function

    Public Function NextDouble() As Double Implements IRandomNumberGenerator.NextDouble
        SyncLock m_Random
            Return m_Random.NextDouble()
        End SyncLock
    End Function
End Class
End Namespace
