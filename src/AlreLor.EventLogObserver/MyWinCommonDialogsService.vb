' Shows text and files in frmMultilineHighlightTextBox. Read-only viewing reuses one shared editor
' that is created lazily and hides on closing, so it can be shown again. Editable sessions get a
' fresh editor, which is disposed once its dialog ends.
Option Strict On
Imports AlreLor.LplTextEditor

Public Class MyWinCommonDialogsService
	Inherits WinForms.Services.WinCommonDialogsService

	''' <summary>
	''' Shared by every instance of the service and created on the first read-only request.
	''' </summary>
	Private Shared m_frmEdior As New Lazy(Of frmMultilineHighlightTextBox)

	Public Overrides Function ShowMultiLineTextEditor(text As String, Optional [ReadOnly] As Boolean = True) As String
		Dim frmEdior As frmMultilineHighlightTextBox

		If [ReadOnly] Then
			frmEdior = m_frmEdior.Value
			frmEdior.HideFormOnClosing = True
		Else
			frmEdior = New frmMultilineHighlightTextBox
		End If

		' Set the editor text
		frmEdior.Text = text
		frmEdior.ReadOnly = [ReadOnly]

		' Try to detect and set syntax highlight
		frmEdior.txtEditor.TryDetectViewAsLanguage()

		' open as dialog
		Try
			' Only an OK result returns the editor text; any other result returns Nothing.
			If AlreLor.WinForms.HelpersUI.ShowDialog(frmEdior) = DialogResult.OK Then
				Return frmEdior.Text
			Else
				Return Nothing
			End If
		Finally
			' Only the per-call editable editor is disposed, because the shared read-only editor
			' is reused by later calls.
			If Not [ReadOnly] Then frmEdior.Dispose()
		End Try
	End Function

	Public Overrides Sub OpenFileEditor(fname As String, lineNo As Integer)
		' open friendly preview
		Dim frmEdior As frmMultilineHighlightTextBox = New frmMultilineHighlightTextBox
		frmEdior.HideFormOnClosing = False
		frmEdior.OpenFile(fname)
		frmEdior.WindowState = System.Windows.Forms.FormWindowState.Normal
		' The editor opens through the application form service rather than as a dialog, so it is
		' not disposed here.
		GlobalAppProperties.MyAppForms.OpenForm(frmEdior)
	End Sub
End Class
