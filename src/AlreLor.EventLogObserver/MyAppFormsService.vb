Option Strict On
Imports DevExpress.XtraBars.Docking
Imports AlreLor.WinForms

Public Class MyAppFormsService
	Inherits WinForms.Services.ApplicationDxFormsServiceBase

	''' <summary>
	''' m_MainForm stays Nothing unless the main form is a frmMain. Members below then return
	''' Nothing or False, or do nothing, instead of touching its panes.
	''' </summary>
	Public Sub New(mainForm As System.Windows.Forms.Form)
		MyBase.New(mainForm)

		If TypeOf mainForm Is frmMain Then
			m_MainForm = DirectCast(mainForm, frmMain)
		End If
	End Sub

	Private m_MainForm As frmMain = Nothing

	Public ReadOnly Property AppMainForm As frmMain
		Get
			Return m_MainForm
		End Get
	End Property

	Public Overrides Sub AppendOutput(content As Object)
		If m_MainForm IsNot Nothing Then
			AppMainForm.Output.AppendHighlight(content.ToString())
		End If
	End Sub

	Public Overrides Property StatusBarText As String
		Get
			Return Nothing
		End Get
		Set(value As String)
		End Set
	End Property

	Public Overrides Property PropertiesObject As Object
		Get
			If m_MainForm Is Nothing Then Return Nothing
			Return AppMainForm.PropertiesObject
		End Get
		Set(value As Object)
			If m_MainForm Is Nothing Then
				GlobalAppProperties.MessageBoxes.ShowInfo("Can't open properties window without Main application window.", String.Empty)
				Return
			Else
				AppMainForm.PropertiesObject = value
			End If
		End Set
	End Property

	Public Overrides ReadOnly Property PropertiesWindowVisible As Boolean
		Get
			If m_MainForm Is Nothing Then Return False
			Return (AppMainForm.pnlProperties.Visibility <> DevExpress.XtraBars.Docking.DockVisibility.Hidden)
		End Get
	End Property

	Public Overrides ReadOnly Property PreviewWindowVisible As Boolean
		Get
			If m_MainForm Is Nothing Then Return False
			Return (AppMainForm.pnlPreview.Visibility <> DevExpress.XtraBars.Docking.DockVisibility.Hidden)
		End Get
	End Property

	Public Overrides Sub SetPreviewContent(content As Object)
		If m_MainForm IsNot Nothing Then
			CallOnUIThread(m_MainForm, Sub()
										   ' The preview pane is made visible before the
										   ' content is set, so the content goes into a shown
										   ' pane.
										   If AppMainForm.pnlPreview.Visibility <> DockVisibility.Visible Then
											   CallOnUIThread(AppMainForm.pnlPreview, Sub() AppMainForm.pnlPreview.Visibility = DockVisibility.Visible)
										   End If
										   AppMainForm.UcPreviewView1.SetPreviewContent(content)
									   End Sub)
		End If
	End Sub

	Public Overrides Sub AddToNotes(content As Object)
		' Reading frmNotes opens the notes window each time, so adding a note also shows it.
		CallOnUIThread(Me.frmNotes, Sub() frmNotes.AddNotes(content))
	End Sub

	Public ReadOnly Property frmNotes As WinForms.frmNotesWindow
		Get
			Dim frm As WinForms.frmNotesWindow = DirectCast(GetMdiChild(GetType(WinForms.frmNotesWindow), createIfNull:=True), WinForms.frmNotesWindow)
			GlobalProperties.AppForms.OpenForm(frm, False, True)
			Return frm
		End Get
	End Property

	''' <summary>
	''' A Nothing form is ignored: the null-conditional checks make both the load block and
	''' Focus no-ops. An already visible form only gets focus.
	''' </summary>
	Public Overrides Sub OpenForm(frm As System.Windows.Forms.Form, Optional bAlwaysAsSDI As Boolean = False, Optional bShowWaitForm As Boolean = True)
		' If already open, then just bring it to focus
		If frm?.Visible = False Then
			' Load form
			Try
				If bShowWaitForm Then Me.ShowWaitForm(Nothing, Nothing)
				GlobalAppProperties.AppForms.StatusBarText = "Loading form '" + frm.Text + "'..."

				' A form becomes an MDI child only when the main form is an MDI container and
				' SDI was not requested. A missing main form counts as not MDI.
				If (m_MainForm?.IsMdiContainer).GetValueOrDefault AndAlso Not bAlwaysAsSDI Then
					' Make this form an MDI Child
					frm.MdiParent = m_MainForm
				End If

				' Check if this is a form opened as many window forms (example is Notes form)
				' for those, we shall pass the control to the main MDI form
				' In this case we also want to create new tab in tabbed view tab control, otherwise, icon is missing
				If m_MainForm Is Nothing Then
					' Without the main window there is no tabbed view, so the form is only shown.
				ElseIf TypeOf frm Is WinForms.frmNotesWindow Then
					' Known form types get a tab with an icon. Other types are shown without
					' an explicit tab.
					Me.m_MainForm.TabbedView1.AddDocument(frm).Image = GlobalAppProperties.GlobalImages.GetImage16x16("notes")
				ElseIf TypeOf frm Is frmDashboardView Then
					' THIS FORM OPENS ITSELF FROM AppStartup sub
					Me.m_MainForm.TabbedView1.AddDocument(frm).Image = GlobalAppProperties.GlobalImages.GetImage16x16("dashboard")
				ElseIf TypeOf frm Is frmEventLogView Then
					Me.m_MainForm.TabbedView1.AddDocument(frm).Image = GlobalAppProperties.GlobalImages.GetImage16x16("grid")
				ElseIf TypeOf frm Is frmDataView Then
					Me.m_MainForm.TabbedView1.AddDocument(frm).Image = GlobalAppProperties.GlobalImages.GetImage16x16("grid")
				End If

				' We don't want Me to capture the events of (form). It MUST raise control to its owner (in our case it's this form).
				frm.Show()
			Finally
				' Runs even when loading throws, so the wait form is not left open.
				CloseWaitForm()
			End Try
		End If

		frm?.Focus()
	End Sub

	''' <summary>
	''' Unlike OpenForm, frm must not be Nothing and the wait form is always shown. Both parents
	''' are cleared so the form opens top-level.
	''' </summary>
	Public Sub OpenSDIForm(frm As System.Windows.Forms.Form)
		' If already open, then just bring it to focus
		If frm.Visible = False Then
			' Load form
			Try
				Me.ShowWaitForm(Nothing, Nothing)
				GlobalAppProperties.AppForms.StatusBarText = "Loading form '" + frm.Text + "'..."
				frm.Parent = Nothing
				frm.MdiParent = Nothing
				' We don't want Me to capture the events of frm. It MUST raise control to its owner (in our case it's this form).
				frm.Show()
			Finally
				CloseWaitForm()
			End Try
		End If
		frm.Focus()
	End Sub
End Class
