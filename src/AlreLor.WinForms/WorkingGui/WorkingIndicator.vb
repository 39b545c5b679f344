Namespace WorkingGui

    ''' <summary>
    ''' The "working" indicator of long operations: a small caption panel over the owner control
    ''' and the wait cursor, shown until StopAnimation. Nested starts are counted; the indicator
    ''' goes away with the last stop.
    ''' </summary>
    Public Class WorkingIndicator

        Public Shared ReadOnly Property Current As New WorkingIndicator()

        Private ReadOnly m_Lock As New Object()
        Private m_Count As Integer = 0
        Private m_Owner As Control = Nothing
        Private m_Panel As Label = Nothing

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return m_Count > 0
            End Get
        End Property

        Public Sub StartAnimation(owner As Control, Optional caption As String = Nothing, Optional description As String = Nothing)
            SyncLock m_Lock
                m_Count += 1
                If m_Count > 1 OrElse owner Is Nothing OrElse owner.IsDisposed Then Return
                m_Owner = owner
            End SyncLock
            owner.CallOnUIThread(Sub()
                                     owner.UseWaitCursor = True
                                     Dim text As String = If(String.IsNullOrEmpty(caption), "Please wait...", caption)
                                     If Not String.IsNullOrEmpty(description) Then text &= vbCrLf & description
                                     m_Panel = New Label() With {.Text = text, .AutoSize = True, .BorderStyle = BorderStyle.FixedSingle,
                                                                 .BackColor = SystemColors.Info, .ForeColor = SystemColors.InfoText, .Padding = New Padding(8)}
                                     owner.Controls.Add(m_Panel)
                                     m_Panel.Location = New Point(Math.Max(0, (owner.ClientSize.Width - m_Panel.PreferredWidth) \ 2), Math.Max(0, (owner.ClientSize.Height - m_Panel.PreferredHeight) \ 2))
                                     m_Panel.BringToFront()
                                     m_Panel.Refresh()
                                 End Sub)
        End Sub

        Public Sub StopAnimation()
            Dim owner As Control
            Dim panel As Label
            SyncLock m_Lock
                If m_Count = 0 Then Return
                m_Count -= 1
                If m_Count > 0 Then Return
                owner = m_Owner
                panel = m_Panel
                m_Owner = Nothing
                m_Panel = Nothing
            End SyncLock
            If owner Is Nothing OrElse owner.IsDisposed Then Return
            owner.CallOnUIThread(Sub()
                                     owner.UseWaitCursor = False
                                     If panel IsNot Nothing Then
                                         owner.Controls.Remove(panel)
                                         panel.Dispose()
                                     End If
                                 End Sub)
        End Sub

        ''' <summary>
        ''' Runs the action on the UI thread of the control with the indicator shown; errors go to
        ''' the exception handler.
        ''' </summary>
        Public Sub LongOperationOnUI(action As Action, ctl As Control)
            StartAnimation(ctl)
            Try
                ctl.CallOnUIThread(action)
            Catch ex As Exception
                GlobalProperties.ExceptionHandler.HandleAppException(ex)
            Finally
                StopAnimation()
            End Try
        End Sub

        ''' <summary>
        ''' Runs the action with the indicator (when bShowIndicator) on the control's UI thread
        ''' (when bOnUIThread) or on a worker thread. The task ends when the action has run.
        ''' </summary>
        Public Function Execute(ctl As Control, bShowIndicator As Boolean, action As Action, bOnUIThread As Boolean) As Task
            If bShowIndicator Then StartAnimation(ctl)
            Try
                If bOnUIThread Then
                    ctl.CallOnUIThread(action)
                    Return Task.FromResult(True)
                End If
                Return Task.Run(action).ContinueWith(Sub(t)
                                                         If bShowIndicator Then StopAnimation()
                                                         If t.Exception IsNot Nothing Then GlobalProperties.ExceptionHandler.HandleAppException(t.Exception.InnerException)
                                                     End Sub)
            Finally
                If bShowIndicator AndAlso bOnUIThread Then StopAnimation()
            End Try
        End Function

    End Class

End Namespace
