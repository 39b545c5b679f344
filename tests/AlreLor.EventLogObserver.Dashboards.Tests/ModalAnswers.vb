''' <summary>
''' Answers the modal windows the code under test opens: the next answer is typed into a window
''' with a text box and confirmed; a window without one is declined (its cancel button) or, with
''' no cancel button, confirmed. Every window's caption and texts are kept in Seen.
''' </summary>
Public NotInheritable Class ModalAnswers
    Implements IDisposable

    Private ReadOnly m_Timer As New Timer With {.Interval = 50}
    Private ReadOnly m_Answers As Queue(Of String)
    Private ReadOnly m_Handled As New HashSet(Of Form)
    Public ReadOnly Seen As New List(Of String)
    ''' <summary>What the user does in a window; True when that also closes it (no answer is given then).</summary>
    Public Property Before As Func(Of Form, Boolean)

    Public Sub New(ParamArray answers() As String)
        m_Answers = New Queue(Of String)(answers)
        AddHandler m_Timer.Tick, AddressOf Answer
        m_Timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse Not f.Visible OrElse m_Handled.Contains(f) Then Continue For
            m_Handled.Add(f)
            Seen.Add(f.Text & ": " & String.Join(" ", AllControls(f).Select(Function(c) c.Text)))
            If Before IsNot Nothing AndAlso Before(f) Then Continue For
            Dim box = AllControls(f).OfType(Of DevExpress.XtraEditors.TextEdit)().FirstOrDefault()
            If box IsNot Nothing Then
                box.Text = If(m_Answers.Count > 0, m_Answers.Dequeue(), "")
                f.AcceptButton.PerformClick()
            ElseIf f.CancelButton IsNot Nothing Then
                f.CancelButton.PerformClick()
            ElseIf f.AcceptButton IsNot Nothing Then
                f.AcceptButton.PerformClick()
            Else
                f.Close()
            End If
        Next
    End Sub

    Private Shared Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each child In AllControls(c)
                Yield child
            Next
        Next
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Timer.Dispose()
    End Sub
End Class
