Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository

Namespace Misc

    ''' <summary>
    ''' A cell editor for long and multi-line texts: a "..." button opens the whole text in an
    ''' editor (see ButtonClick), and with TruncateText the cell shows only the first line, cut at
    ''' MaxDisplayLength characters, followed by "...".
    ''' </summary>
    Public Class RepositoryItemMultiLineButtonEdit
        Inherits RepositoryItemButtonEdit

        Public Sub New()
            Me.Buttons.Add(New EditorButton(ButtonPredefines.Ellipsis))
        End Sub

        Public Property TruncateText As Boolean = True

        ''' <summary>
        ''' The grid's "highlight cell text" toggle (menu and ribbon check state).
        ''' </summary>
        Public Property HighlightCellText As Boolean = False

        Public Property MaxDisplayLength As Integer = 255

        Public Overrides Function GetDisplayText(format As FormatInfo, editValue As Object) As String
            Dim text As String = MyBase.GetDisplayText(format, editValue)
            If Not TruncateText OrElse text Is Nothing Then Return text
            Dim lineEnd As Integer = text.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
            If lineEnd >= 0 AndAlso lineEnd < text.Length Then
                Return Left(text, Math.Min(lineEnd, MaxDisplayLength)) & "..."
            End If
            If text.Length > MaxDisplayLength Then Return text.Substring(0, MaxDisplayLength) & "..."
            Return text
        End Function
    End Class

End Namespace
