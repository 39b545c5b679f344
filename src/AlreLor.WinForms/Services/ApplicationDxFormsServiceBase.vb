' Opens forms as MDI children of a main form when one is given, finds or creates one form per
' type, and shows a busy indicator around form loading. The main form sits in a shared field that
' each constructor call overwrites, so the latest instance decides the parent for all instances.
' Without a main form, created forms are tracked in a per-instance list that drops disposed
' entries on each lookup. The output, preview and notes hooks do nothing except throw under a
' debugger, and are Overridable.
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports AlreLor.CommonServiceProviders
Namespace Services
    ''' <summary>
    ''' DevExpress based <see>IApplicationFormsService</see> implementation
    ''' </summary>
    Public Class ApplicationDxFormsServiceBase
        Implements IApplicationFormsService

        ''' <summary>
        ''' This field is shared across all instances, and every constructor call replaces it, even
        ''' with Nothing.
        ''' </summary>
        Private Shared m_MainForm As Form = Nothing

        Public Sub New(mainForm As Form)
            m_MainForm = mainForm
        End Sub

        Public Overridable Function GetMdiChild(formType As Type, createIfNull As Boolean) As Form Implements IApplicationFormsService.GetMdiChild
            Dim mdiChildren As IEnumerable(Of Form)
            If MainForm IsNot Nothing Then
                mdiChildren = MainForm.MdiChildren
            Else
                If m_ListOfForms Is Nothing Then
                    m_ListOfForms = New List(Of Form)
                End If
                ' Forms closed since the last call are removed first. As a result, a disposed form
                ' is never returned, and a new one is created in its place.
                m_ListOfForms.RemoveAll(Function(f) f.IsDisposed)
                mdiChildren = m_ListOfForms
            End If

            ' Matching is on the exact runtime type, so a subclass of formType is not returned.
            ' The first match wins.
            For Each child In mdiChildren
                If child.GetType() Is formType Then
                    Return child
                End If
            Next

            If Not createIfNull Then Return Nothing

            ' Passing True lets Activator use a non-public parameterless constructor. This line
            ' throws if formType has no parameterless constructor or does not derive from Form.
            Dim mdiChild = CType(Activator.CreateInstance(formType, True), Form)

            If MainForm IsNot Nothing Then
                mdiChild.MdiParent = MainForm
            Else
                m_ListOfForms.Add(mdiChild)
            End If

            Return mdiChild
        End Function

        Private m_ListOfForms As List(Of Form) = Nothing

        Public Sub CloseWaitForm() Implements IApplicationFormsService.CloseWaitForm
            Try
                ' EnableWaitForm defaults to false in non-interactive processes such as services;
                ' in that case the indicator is never touched.
                If Not EnableWaitForm Then Return

                WorkingIndicator.Current.StopAnimation()
            Catch ex As Exception
                If Debugger.IsAttached Then Throw
            End Try
        End Sub

        Public Sub ShowWaitForm(Optional ByVal caption As String = Nothing, Optional ByVal description As String = Nothing) Implements IApplicationFormsService.ShowWaitForm
            Try
                If Not EnableWaitForm Then Return

                ' A description is used only together with a caption; a description without a
                ' caption falls to the parameterless overload. The owner falls back to
                ' AppForms.MainForm when no form is active.
                If Not String.IsNullOrEmpty(caption) AndAlso Not String.IsNullOrEmpty(description) Then
                    WorkingIndicator.Current.StartAnimation(If(Form.ActiveForm, AppForms.MainForm), caption, description)
                ElseIf Not String.IsNullOrEmpty(caption) Then
                    WorkingIndicator.Current.StartAnimation(If(Form.ActiveForm, AppForms.MainForm), caption)
                Else
                    WorkingIndicator.Current.StartAnimation(If(Form.ActiveForm, AppForms.MainForm))
                End If
            Catch ex As Exception
                If Debugger.IsAttached Then Throw
            End Try
        End Sub

        Public Overridable Sub AppendOutput(content As Object) Implements IApplicationFormsService.AppendOutput
            If Debugger.IsAttached Then
                Throw New NotImplementedException()
            End If
        End Sub

        Public Overridable Sub SetPreviewContent(content As Object) Implements IApplicationFormsService.SetPreviewContent
            If Debugger.IsAttached Then
                Throw New NotImplementedException()
            End If
        End Sub

        Public Overridable Sub AddToNotes(content As Object) Implements IApplicationFormsService.AddToNotes
            If Debugger.IsAttached Then
                Throw New NotImplementedException()
            End If
        End Sub

        Public Overridable Sub OpenForm(frm As Form, Optional bAlwaysAsSDI As Boolean = False, Optional bShowWaitForm As Boolean = True) Implements IApplicationFormsService.OpenForm
            ' The test is True only for a non-null hidden form. A null frm gives Nothing, which If
            ' treats as false. Already visible forms therefore skip loading and are just focused.
            If frm?.Visible = False Then
                Try
                    If bShowWaitForm Then
                        ShowWaitForm()
                    End If
                    AppForms.StatusBarText = "Loading form '" + frm.Text + "'..."
                    ' This uses the shared field directly, not the overridable MainForm property,
                    ' so overriding MainForm does not change the parent chosen here.
                    If m_MainForm?.IsMdiContainer AndAlso Not bAlwaysAsSDI Then
                        frm.MdiParent = m_MainForm
                    End If
                    frm.Show()
                Finally
                    If bShowWaitForm Then
                        CloseWaitForm()
                    End If
                End Try
            End If
            frm?.Focus()
        End Sub

        Public Sub OpenForm(userctrl As UserControl, Optional bAlwaysAsSDI As Boolean = False, Optional bShowWaitForm As Boolean = True) Implements IApplicationFormsService.OpenForm
            ' The wrapper form takes the control's Name, not its Text, as its caption. The control
            ' is docked to fill the form before the form is opened.
            Dim frm As New XtraForm With {.Text = userctrl.Name}
            userctrl.Dock = DockStyle.Fill
            frm.Controls.Add(userctrl)
            OpenForm(frm, bAlwaysAsSDI, bShowWaitForm)
        End Sub

        Public Overridable ReadOnly Property MainForm As Form Implements IApplicationFormsService.MainForm
            Get
                Return m_MainForm
            End Get
        End Property

        ''' <summary>
        ''' Initialised from Environment.UserInteractive when the instance is created. It can be
        ''' changed later to force the indicator on or off.
        ''' </summary>
        Public Property EnableWaitForm As Boolean = Environment.UserInteractive

        ''' <summary>
        ''' The getter always returns an empty string and the setter discards the value.
        ''' PropertiesObject and both visibility properties likewise return fixed defaults.
        ''' </summary>
        Public Overridable Property StatusBarText As String Implements IApplicationFormsService.StatusBarText
            Get
                Return ""
            End Get
            Set(value As String)

            End Set
        End Property

        Public Overridable Property PropertiesObject As Object Implements IApplicationFormsService.PropertiesObject
            Get
                Return Nothing
            End Get
            Set(value As Object)

            End Set
        End Property

        Public Overridable ReadOnly Property PropertiesWindowVisible As Boolean Implements IApplicationFormsService.PropertiesWindowVisible
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property PreviewWindowVisible As Boolean Implements IApplicationFormsService.PreviewWindowVisible
            Get
                Return False
            End Get
        End Property
    End Class
End Namespace
