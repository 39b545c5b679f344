' Provides the application's output, preview, notes and properties windows as Shared Lazy
' singletons that every instance of the service reuses. Each window is built on first use. Its
' FormClosing handler cancels the close and hides the window, so the same instance and its content
' remain for the next time it is shown. Each public call hands its work to the window's
' CallOnUIThread and first shows the window if it is hidden.
Imports System.Windows.Forms
Imports AlreLor.Services.UI
Imports DevExpress.XtraEditors

Namespace Services

Public Class SimpleAppFormsService
    Inherits ApplicationDxFormsServiceBase

    Public Sub New(mainForm As Form)
        MyBase.New(mainForm)
    End Sub


    ''' <summary>
    ''' Lazy(Of T) built from a factory is thread-safe by default, so concurrent first calls still
    ''' create a single window.
    ''' </summary>
    Private Shared frmOutput As New Lazy(Of frmMultilineTextBox)(
              Function()
                  Dim frm = New frmMultilineTextBox() With {
                      .Caption = "Output Form"
                  }
                  AddHandler frm.FormClosing, Sub(s, e)
                                                  ' Cancelling the close keeps the form from being
                                                  ' disposed, which the Lazy relies on; otherwise it
                                                  ' would keep handing out a disposed form.
                                                  CType(s, Form).Hide()
                                                  e.Cancel = True
                                              End Sub

                  Return frm
              End Function
          )

    ''' <summary>
    ''' Normally created by frmPreview's factory, which adds it to the preview form with Fill
    ''' docking.
    ''' </summary>
    Private Shared ucPreviewView As New Lazy(Of ucPreviewView)(
        Function()
            Dim preview = New ucPreviewView() With {
                .Dock = DockStyle.Fill
             }
            Return preview
        End Function
    )

    Private Shared frmPreview As New Lazy(Of XtraForm)(
          Function()
              Dim form = New XtraForm() With {
                  .Text = "Preview Form",
                  .Height = 400,
                  .Width = 300,
                  .TopMost = True
              }
              form.Controls.Add(ucPreviewView.Value)

              AddHandler form.FormClosing, Sub(s, e)
                                               CType(s, Form).Hide()
                                               e.Cancel = True
                                           End Sub

              Return form
          End Function
      )

    Private Shared frmNotes As New Lazy(Of frmNotesWindow)(
          Function()
              Dim frm = New frmNotesWindow()
              AddHandler frm.FormClosing, Sub(s, e)
                                              CType(s, Form).Hide()
                                              e.Cancel = True
                                          End Sub

              Return frm
          End Function
      )
    Private Shared frmProperties As New Lazy(Of frmProperties)(
              Function()
                  Dim frm = New frmProperties() With {
                      .Caption = "Properties Form",
                      .TopMost = True
                  }
                  AddHandler frm.FormClosing, Sub(s, e)
                                                  CType(s, Form).Hide()
                                                  e.Cancel = True
                                              End Sub

                  Return frm
              End Function
          )

    Public Overrides Sub AppendOutput(content As Object)
        frmOutput.Value.CallOnUIThread(Sub()
                                           If Not frmOutput.Value.Visible Then frmOutput.Value.Show()
                                           If content Is Nothing Then
                                               ' Nothing is written as <NULL>, and each call ends
                                               ' its text with a newline.
                                               frmOutput.Value.txtText.MaskBox.AppendText("<NULL>" & vbNewLine)
                                           Else
                                               frmOutput.Value.txtText.MaskBox.AppendText(content.ToString() & vbNewLine)
                                           End If
                                       End Sub)
    End Sub

    Public Overrides Sub SetPreviewContent(content As Object)
        frmPreview.Value.CallOnUIThread(Sub()
                                            ' frmPreview.Value already exists at this point, so
                                            ' PreviewWindowVisible comes down to the form's
                                            ' Visible flag.
                                            If Not PreviewWindowVisible Then frmPreview.Value.Show()
                                            ucPreviewView.Value.SetPreviewContent(content)
                                        End Sub)
    End Sub

    Public Overrides Sub AddToNotes(content As Object)
        frmNotes.Value.CallOnUIThread(Sub()
                                          If Not frmNotes.Value.Visible Then frmNotes.Value.Show()
                                          frmNotes.Value.AddNotes(content)
                                          ' BringToFront runs on every call, not only when the
                                          ' window has just been shown.
                                          frmNotes.Value.BringToFront()
                                      End Sub)

    End Sub

    ''' <summary>
    ''' MainForm and StatusBarText only pass through to the base class.
    ''' </summary>
    Public Overrides ReadOnly Property MainForm As Form
        Get
            Return MyBase.MainForm
        End Get
    End Property

    Public Overrides Property StatusBarText As String
        Get
            Return MyBase.StatusBarText
        End Get
        Set
            MyBase.StatusBarText = value
        End Set
    End Property

    Public Overrides Property PropertiesObject As Object
        Get
            ' Reading this creates the properties form if it does not exist yet, unlike
            ' PropertiesWindowVisible.
            Return frmProperties.Value.SelectedObject
        End Get
        Set(ByVal value As Object)
            frmProperties.Value.CallOnUIThread(Sub()
                                                   If Not frmProperties.Value.Visible Then frmProperties.Value.Show()
                                                   frmProperties.Value.SelectedObject = value
                                               End Sub)
        End Set
    End Property

    Public Overrides ReadOnly Property PropertiesWindowVisible As Boolean
        Get
            ' IsValueCreated is checked first, so asking about visibility never creates the
            ' window.
            Return frmProperties.IsValueCreated AndAlso frmProperties.Value.Visible
        End Get
    End Property

    Public Overrides ReadOnly Property PreviewWindowVisible As Boolean
        Get
            Return frmPreview.IsValueCreated AndAlso frmPreview.Value.Visible
        End Get
    End Property

End Class

End Namespace
