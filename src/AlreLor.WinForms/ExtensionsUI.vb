Imports System.Runtime.CompilerServices

''' <summary>
''' Runs UI work on the thread that owns a control.
''' </summary>
Public Module ExtensionsUI

    ''' <summary>
    ''' Invokes the action on the control's thread when called from another thread, otherwise
    ''' runs it at once. A control without a handle runs the action on the calling thread.
    ''' </summary>
    <Extension()>
    Public Sub CallOnUIThread(ctl As Control, action As Action)
        If ctl IsNot Nothing AndAlso ctl.IsHandleCreated AndAlso ctl.InvokeRequired Then
            ctl.Invoke(action)
        Else
            action()
        End If
    End Sub

End Module
