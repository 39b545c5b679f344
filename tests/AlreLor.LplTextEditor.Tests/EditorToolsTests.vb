' Extends EditorTests with the tools the user reaches from the editor's menu, the find dialog and
' drag and drop, reusing the window, the folder and the Editor property. ClickMenu clicks menu
' items by their caption. Modal boxes and dialogs are closed by WinForms timers, which fire while
' the message loop runs inside the modal call. The save and open test swaps the common dialogs
' service for FixedPathDialogs and puts the previous provider back in Finally, because the
' provider is shared by the whole process.
Imports System.Reflection
Imports ActiproSoftware.SyntaxEditor
Imports AlreLor.LplTextEditor.SyntaxEditor

''' <summary>The editor's tools as the user reaches them: menu items, the find dialog, drops.</summary>
Partial Public Class EditorTests

    ''' <summary>Answers the open and save dialogs with a fixed path.</summary>
    Private Class FixedPathDialogs
        Inherits AlreLor.WinForms.Services.WinCommonDialogsService
        ''' <summary>
        ''' Both overrides return this path, whatever filter, index or folder is asked for.
        ''' </summary>
        Public PathToAnswer As String
        Public Overrides Function ShowOpenFile(Optional Filter As String = Nothing, Optional FilerIndex As Integer = 0, Optional InitialDirectory As String = Nothing) As String
            Return PathToAnswer
        End Function
        Public Overrides Function ShowSaveFile(FileName As String, Optional Filter As String = Nothing, Optional InitialDirectory As String = Nothing, Optional FilerIndex As Integer = 0) As String
            Return PathToAnswer
        End Function
    End Class

    Private Sub ClickMenu(caption As String)
        ' GetMenuItem finds the item by its caption text.
        _form.txtEditor.GetMenuItem(caption).PerformClick()
    End Sub

    <Fact>
    Public Sub MarkAllMarksEveryMatch()
        _form.Text = "SELECT logs FROM logs" & vbLf & "-- logs"
        Using frm As New FindReplaceForm(Editor, New FindReplaceOptions With {.FindText = "logs"})
            frm.Show()
            ' Mark All is pressed before the form is disposed, and the marks stay on the document
            ' afterwards.
            frm.Controls.OfType(Of DevExpress.XtraEditors.SimpleButton)().First(Function(b) b.Text = "&Mark All").PerformClick()
        End Using
        Dim layer = Editor.Document.SpanIndicatorLayers("FindReplaceMarkAll")
        ' Offsets 7, 17 and 25 come after "SELECT ", after "SELECT logs FROM ", and after the
        ' first line's 22 characters with its line feed plus "-- ", so the match inside the
        ' comment counts too.
        Assert.Equal({7, 17, 25}, Enumerable.Range(0, layer.Count).Select(Function(i) layer(i).TextRange.FirstOffset).ToArray())
        ' The marks are shown underlined once the editor has redrawn.
        Dim until = DateTime.Now.AddSeconds(3)
        ' Polls the RTF for the underline code for up to 3 seconds, pumping events so the redraw
        ' can happen.
        Do While Not Editor.Rtf.Contains("\ul") AndAlso DateTime.Now < until
            Application.DoEvents()
        Loop
        Assert.Contains("\ul", Editor.Rtf)
    End Sub

    <Fact>
    Public Sub FindFormStaysOnTopAndApartAfterItsMessageBox()
        _form.Text = "SELECT 1"
        ClickMenu("Find And Replace")
        Dim find = Application.OpenForms.OfType(Of FindReplaceForm)().Single()
        find.findTextBox.Text = "missing"
        Dim box As Form = Nothing
        ' The timer fires during the modal message box that Find Next shows when nothing matches;
        ' it finds the modal form and closes it, so PerformClick returns.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                               If box Is Nothing Then Return
                               t.Stop()
                               box.Close()
                           End Sub
        t.Start()
        find.Controls.OfType(Of DevExpress.XtraEditors.SimpleButton)().First(Function(b) b.Text = "&Find Next").PerformClick()
        ' Disposed once the click returns; box is set only if a modal box appeared.
        t.Dispose()
        Assert.NotNull(box)
        ClickMenu("Find And Replace")
        ' A second menu click must reuse the open find form instead of opening another.
        Assert.Same(find, Application.OpenForms.OfType(Of FindReplaceForm)().Single())
        ' Kept above the modal query dialog, and with an application context of its own, which Mono
        ' needs to let the form have the keyboard after a message box (see KeepOwnApplicationContext).
        Assert.True(find.Visible AndAlso find.TopMost)
        ' Reads Form's private context field through reflection.
        Assert.NotNull(GetType(Form).GetField("context", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(find))
        find.Dispose()
    End Sub

    <Fact>
    Public Sub SaveAndOpenRoundTripThroughTheFileMenu()
        Dim dialogs As New FixedPathDialogs With {.PathToAnswer = Path.Combine(_dir, "saved.sql")}
        Dim before = AlreLor.ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService)()
        AlreLor.ServiceProviders.Instance.SetProvider(Of AlreLor.Services.UI.ICommonDialogsService)(dialogs)
        Try
            _form.Text = "SELECT 1" & vbLf & "SELECT 2"
            ClickMenu("Save As Plain Text")
            ' Saving writes CRLF line endings even though the editor text uses LF.
            Assert.Equal("SELECT 1" & vbCrLf & "SELECT 2", File.ReadAllText(dialogs.PathToAnswer))

            File.WriteAllText(dialogs.PathToAnswer, "SELECT 3")
            ClickMenu("Open")
            Assert.Equal("SELECT 3", _form.Text)
        Finally
            AlreLor.ServiceProviders.Instance.SetProvider(before)
        End Try
    End Sub

    <Fact>
    Public Sub DroppedFileIsInsertedAsItsQuotedPath()
        Dim logFile = Path.Combine(_dir, "drop.log")
        File.WriteAllText(logFile, "x")
        _form.Text = "SELECT * FROM "
        Dim data As New DataObject(DataFormats.FileDrop, New String() {logFile})
        ' The screen point of the last character; the drop lands 40 pixels to its right and 2
        ' pixels down, past the end of the text.
        Dim p = Editor.PointToScreen(Editor.GetPositionFromCharIndex(Editor.TextLength - 1))
        GetType(Control).GetMethod("OnDragDrop", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Editor, {New DragEventArgs(data, 0, p.X + 40, p.Y + 2, DragDropEffects.Copy, DragDropEffects.Copy)})
        ' The path is inserted at the end, wrapped in single quotes.
        Assert.Equal("SELECT * FROM '" & logFile & "'", _form.Text)
    End Sub

    <Fact>
    Public Sub RunCommandIsRaisedByF5WithTheQuery()
        ' Run is offered in LplMode, the mode of an editor whose host runs the text.
        Using host As New Form(), lpl As New ucLplTextEditor With {.LplMode = True, .Dock = DockStyle.Fill}
            host.Controls.Add(lpl)
            host.Show()
            Dim ran As String = Nothing
            ' The handler reads the text from the sender, so it sees the editor's text at the
            ' moment Run fires.
            AddHandler lpl.RunCommand, Sub(s) ran = DirectCast(s, ucLplTextEditor).Text
            lpl.Text = "SELECT 42"
            Dim run = lpl.GetMenuItem("Run")
            ' F5 is the Run item's shortcut, and the click below stands in for the key.
            Assert.Equal(Keys.F5, run.ItemShortcut.Key)
            run.PerformClick()
            Assert.Equal("SELECT 42", ran)
        End Using
    End Sub

    <Fact>
    Public Sub ReopenedEditorDialogKeepsOneMenuAndItsCaption()
        ' Each ShowDialog of the query dialog loads the editor again under Mono (a closed dialog's
        ' handle is destroyed).
        Using frm As New frmMultilineHighlightTextBox()
            frm.Text = "SELECT 1"
            Dim menuItems As New List(Of Integer)
            For i = 1 To 2
                ' Fires once ShowDialog is running: it records the toolbar item count, then sets
                ' DialogResult, which closes the dialog.
                Dim t As New Timer With {.Interval = 300}
                AddHandler t.Tick, Sub()
                                       t.Stop()
                                       ' Counts the items across every ToolStrip found anywhere in
                                       ' the form.
                                       menuItems.Add(AllControls(frm).OfType(Of ToolStrip)().Sum(Function(s) s.Items.Count))
                                       frm.DialogResult = DialogResult.Cancel
                                   End Sub
                t.Start()
                frm.ShowDialog()
            Next
            ' Equal counts show that the second load did not add the menu again.
            Assert.Equal(menuItems(0), menuItems(1))
            Assert.Equal("SELECT 1", frm.Text)
            ' The form's own Text gives the editor text, so the caption is read through Form.
            Assert.Equal("Text Editor", DirectCast(frm, Form).Text)
        End Using
    End Sub

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        ' Depth first: each control is followed by all of its descendants, at any depth.
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function
End Class
