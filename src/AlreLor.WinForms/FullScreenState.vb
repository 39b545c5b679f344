''' <summary>
''' Switches a form to full screen (no border, covering its screen) and back: each call to
''' FullScreen toggles, and the form's earlier border, state, bounds and TopMost come back.
''' </summary>
Public Class FullScreenState

    Private m_IsFullScreen As Boolean = False
    Private m_BorderStyle As FormBorderStyle
    Private m_WindowState As FormWindowState
    Private m_Bounds As Rectangle
    Private m_TopMost As Boolean

    Public ReadOnly Property IsFullScreen As Boolean
        Get
            Return m_IsFullScreen
        End Get
    End Property

    Public Sub FullScreen(frm As Form)
        If m_IsFullScreen Then
            frm.FormBorderStyle = m_BorderStyle
            frm.TopMost = m_TopMost
            frm.WindowState = FormWindowState.Normal
            frm.Bounds = m_Bounds
            frm.WindowState = m_WindowState
            m_IsFullScreen = False
        Else
            m_BorderStyle = frm.FormBorderStyle
            m_WindowState = frm.WindowState
            m_TopMost = frm.TopMost
            frm.WindowState = FormWindowState.Normal
            m_Bounds = frm.Bounds
            frm.FormBorderStyle = FormBorderStyle.None
            frm.Bounds = Screen.FromControl(frm).Bounds
            m_IsFullScreen = True
        End If
    End Sub

End Class
