' Small helpers for clamping and range checks on integers, generic membership tests and averaging
' two colors.
Imports System.Drawing

Namespace Extensions
    Public Module MiscExtensions

        ''' <summary>
        ''' Clamps x into lo..hi; for example, InRange(15, 0, 10) gives 10 and InRange(-3, 0, 10)
        ''' gives 0.
        ''' </summary>
        Public Function InRange(x As Int32, lo As Int32, hi As Int32) As Int32
            If (x < lo) Then
                Return lo
            ElseIf (x > hi) Then
                Return hi
            Else
                Return x
            End If
        End Function

        Public Function IsInRange(x As Int32, lo As Int32, hi As Int32) As Boolean
            Return x >= lo AndAlso x <= hi
        End Function

        <System.Runtime.CompilerServices.Extension>
        Public Function IsIn(Of T)(source As T, ParamArray values As T()) As Boolean
            For Each param In values
                If param.Equals(source) Then
                    Return True
                End If
            Next

            Return False
        End Function

        Public Function HalfMix(one As Color, two As Color) As Color
            ' Channels are widened to Integer so 255 + 255 = 510 fits. Then >> 1 halves it,
            ' rounding down, so 3 and 4 give 3.
            Return Color.FromArgb((CInt(one.A) + two.A) >> 1, (CInt(one.R) + two.R) >> 1, (CInt(one.G) + two.G) >> 1, (CInt(one.B) + two.B) >> 1)
        End Function

    End Module
End Namespace
