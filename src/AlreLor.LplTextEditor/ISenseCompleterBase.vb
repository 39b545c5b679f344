''' <summary>
''' Binds to the editor while the member list is open. It saves the list's Tag and
''' AllowedCharacters, replaces them, and puts them back in Unbind.
''' </summary>
Friend MustInherit Class ISenseCompleterBase
    Implements IISenseCompleter

    Protected _editor As ActiproSoftware.SyntaxEditor.SyntaxEditor
    Protected _tagValueOld As Object ' To preserve compability this completer changes Tag propertyvalue of memberlist component. This valu want to rever, when completer was disposed.
    Protected _isenseStartPos As Integer 'offset of cariet in time when isense was activated.
    Private _allowedCharsOld As ActiproSoftware.SyntaxEditor.CharClass ' OR'ed values with member MemberListAllowedChars identify which chars can be added to current isense expression. For individual completers implementd as AllowedChars. This old list of allowed chars is here to backup when isense was activated and restore when end.
    'When mousedown and selactionChange while is this caset still in areas, where this completer can work. But uf isense open invalid area it is changed, then is isense to close.

    Protected MustOverride Sub PopulateMemberList(memberList As ActiproSoftware.SyntaxEditor.IntelliPromptMemberList, tokenText As String)

    ''' <summary>
    ''' Empty by default, so the base AllowedCharsClass yields an empty character class.
    ''' </summary>
    Protected Overridable ReadOnly Property AllowedChars As Char()
        Get
            Return {}
        End Get
    End Property

    Protected Overridable ReadOnly Property AllowedCharsClass As ActiproSoftware.SyntaxEditor.CharClass
        Get
            Dim list As New ActiproSoftware.SyntaxEditor.CharClass
            For Each c In AllowedChars
                list.Add(c)
            Next
            Return list
        End Get
    End Property

    Protected Sub New(editor As ActiproSoftware.SyntaxEditor.SyntaxEditor)

        _editor = editor
        AddHandler _editor.IntelliPromptMemberListClosed, AddressOf _editor_IntelliPromptMemberListClosed
        AddHandler _editor.DocumentPreTextChanging, AddressOf _editor_DocumentPreTextChanging
        AddHandler _editor.DocumentTextChanged, AddressOf _editor_DocumentTextChanged
        AddHandler _editor.KeyDown, AddressOf _editor_KeyDown

        ' The previous Tag is saved before this completer overwrites it, so Unbind can restore it.
        _tagValueOld = _editor.IntelliPrompt.MemberList.Tag
        _editor.IntelliPrompt.MemberList.Tag = Me

        ' Captured before the SelectionChanged handler is attached. It is the reference point for
        ' deciding when the caret has left the word.
        _isenseStartPos = _editor.Caret.Offset
        AddHandler _editor.SelectionChanged, AddressOf _editor_SelectionChanged

        ' Must be read before the next line replaces it, or the original set is lost.
        _allowedCharsOld = _editor.IntelliPrompt.MemberList.AllowedCharacters
        _editor.IntelliPrompt.MemberList.AllowedCharacters = AllowedCharsClass

    End Sub

    Protected Sub New(editor As ActiproSoftware.SyntaxEditor.SyntaxEditor, startCompleteText As String)
        Me.PopulateMemberList(editor.IntelliPrompt.MemberList, startCompleteText)
    End Sub

    Protected Overridable Sub _box_IsSelectionVirtualChanged(sender As Object, e As EventArgs)
    End Sub

    Protected Overridable Sub _editor_DocumentPreTextChanging(sender As Object, e As ActiproSoftware.SyntaxEditor.DocumentModificationEventArgs)
    End Sub

    Protected Overridable Sub _editor_DocumentTextChanged(sender As Object, e As ActiproSoftware.SyntaxEditor.DocumentModificationEventArgs)
    End Sub

    Protected Overridable Sub _editor_IntelliPromptMemberListClosed(sender As Object, e As ComponentModel.CancelEventArgs)
        Me.Unbind()
    End Sub

    Protected Overridable Sub _editor_KeyDown(sender As Object, e As KeyEventArgs)

    End Sub

    Protected Overridable Sub _editor_SelectionChanged(sender As Object, e As ActiproSoftware.SyntaxEditor.SelectionEventArgs)
        ' Unbind when the selection starts past the start position while the list selection is
        ' virtual, or ends before the start position. Either way the caret has left the word being
        ' completed.
        If (e.Selection.StartOffset > _isenseStartPos AndAlso _editor.IntelliPrompt.MemberList.IsSelectionVirtual) OrElse e.Selection.EndOffset < _isenseStartPos Then
            Me.Unbind()
        End If
    End Sub

    Public Sub CompleteWord(offset As Integer, lenght As Integer) Implements IISenseCompleter.CompleteWord
        ' An empty member list is never shown. The completer unbinds instead.
        If _editor.IntelliPrompt.MemberList.Count > 0 Then

            If lenght <= 0 Then '  Probably zero length - exisit. When string is selected with with is activected as surround. Original is removed and replaced by surr. If a user hit backspace, then exception system does not like zero length selection in editor.
                Me.Show()
                Return
            End If
            ' The completer unbinds only when the member list reports that it completed the word.
            ' Otherwise it stays bound for further typing.
            If _editor.IntelliPrompt.MemberList.CompleteWord(offset, lenght) Then
                Me.Unbind()
            End If
        Else
            Me.Unbind()
        End If

    End Sub

    Public Sub Show() Implements IISenseCompleter.Show
        ' Same empty-list rule as CompleteWord: no items means unbind instead of showing.
        If _editor.IntelliPrompt.MemberList.Count > 0 Then
            _editor.IntelliPrompt.MemberList.Show()
        Else
            Me.Unbind()
        End If
    End Sub

    ''' <summary>
    ''' Restores the saved Tag and allowed characters and detaches every handler attached in the
    ''' constructor. Removing a handler that is not attached does nothing.
    ''' </summary>
    Protected Overridable Sub Unbind()
        ' Restore previous tag (if possible)
        _editor.IntelliPrompt.MemberList.Tag = _tagValueOld
        _tagValueOld = Nothing
        ' Unhook events since complter doesn't exist to backage accidental spaces in text.
        RemoveHandler _editor.IntelliPromptMemberListClosed, AddressOf _editor_IntelliPromptMemberListClosed
        RemoveHandler _editor.DocumentPreTextChanging, AddressOf _editor_DocumentPreTextChanging
        RemoveHandler _editor.DocumentTextChanged, AddressOf _editor_DocumentTextChanged
        RemoveHandler _editor.KeyDown, AddressOf _editor_KeyDown

        RemoveHandler _editor.SelectionChanged, AddressOf _editor_SelectionChanged ' Almost always when spaces are in text too

        _editor.IntelliPrompt.MemberList.AllowedCharacters = _allowedCharsOld
    End Sub
End Class
