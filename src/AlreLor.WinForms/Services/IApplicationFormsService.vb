' Declares the services a main window offers to other code: getting or creating MDI children, a
' wait form, properties and preview panes, status bar text, output and notes, and opening forms or
' user controls.
Imports AlreLor.WinForms.Services

Namespace Services
    Public Interface IApplicationFormsService

        ReadOnly Property MainForm As Form

        Function GetMdiChild(ByVal formType As Type, ByVal createIfNull As Boolean) As Form

        Sub ShowWaitForm(Optional ByVal caption As String = Nothing, Optional ByVal description As String = Nothing)

        Sub CloseWaitForm()

        ReadOnly Property PropertiesWindowVisible As Boolean

        Property PropertiesObject As Object

        Property StatusBarText As String

        ReadOnly Property PreviewWindowVisible As Boolean

        Sub SetPreviewContent(ByVal content As Object)

        Sub AppendOutput(ByVal content As Object)

        Sub AddToNotes(ByVal content As Object)

        ''' <summary>
        ''' Overloaded for a Form or a UserControl; by default callers get no forced SDI and a wait
        ''' form shown.
        ''' </summary>
        Sub OpenForm(ByVal frm As Form, Optional bAlwaysAsSDI As Boolean = False, Optional bShowWaitForm As Boolean = True)

        Sub OpenForm(ByVal userctrl As UserControl, Optional bAlwaysAsSDI As Boolean = False, Optional bShowWaitForm As Boolean = True)

    End Interface
End Namespace
