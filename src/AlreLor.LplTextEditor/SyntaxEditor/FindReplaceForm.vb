Imports System.ComponentModel
Imports ActiproSoftware.SyntaxEditor
Imports ActiproSoftware.WinUICore
Imports ActiproSoftware.Products.SyntaxEditor

Namespace SyntaxEditor
''' <summary>
''' Represents a Visual Studio-style Find and Replace dialog.
''' </summary>
Public Class FindReplaceForm

  Private options_Renamed As FindReplaceOptions
  Private syntaxEditor_Renamed As ActiproSoftware.SyntaxEditor.SyntaxEditor

  <Category("Action"), Description("Occurs when there is a status change.")>
  Public Event StatusChanged As FindReplaceStatusChangeEventHandler

  '''
  ''' <summary>
  ''' Initializes a new instance of the <see cref="FindReplaceForm"/> class.
  ''' </summary>
  ''' <param name="syntaxEditor">The <see cref="SyntaxEditor"/> control to find and replace; or <c>null</c> to dynamically find/replace in the active document.</param>
  ''' <param name="options">The initial find and replace options.</param>
  ''' <exception cref="ArgumentNullException"><paramref name="options"/> is <c>null</c>.</exception>
  '''
  Public Sub New(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, options As FindReplaceOptions)
    InitializeComponent()

    ' The editor may be Nothing. Every action handler then updates the options but performs no
    ' search and raises no status.
    If options Is Nothing Then Throw New ArgumentNullException("options")
    syntaxEditor_Renamed = syntaxEditor
    options_Renamed = options

    ' Initialize strings
    Text = SR.GetString("FindReplaceForm_Text")
    closeButton.Text = SR.GetString("General_CloseButton_Text")
    findButton.Text = SR.GetString("FindReplaceForm_FindButton_Text")
    findWhatLabel.Text = SR.GetString("FindReplaceForm_FindWhatLabel_Text")
    markAllButton.Text = SR.GetString("FindReplaceForm_MarkAllButton_Text")
    markWithCheckBox.Text = SR.GetString("FindReplaceForm_MarkWithCheckBox_Text")
    matchCaseCheckBox.Text = SR.GetString("FindReplaceForm_MatchCaseCheckBox_Text")
    matchWholeWordCheckBox.Text = SR.GetString("FindReplaceForm_MatchWholeWordCheckBox_Text")
    replaceButton.Text = SR.GetString("FindReplaceForm_ReplaceButton_Text")
    replaceAllButton.Text = SR.GetString("FindReplaceForm_ReplaceAllButton_Text")
    replaceWithLabel.Text = SR.GetString("FindReplaceForm_ReplaceWithLabel_Text")
    searchHiddenTextCheckBox.Text = SR.GetString("FindReplaceForm_SearchHiddenTextCheckBox_Text")
    searchInSelectionCheckBox.Text = SR.GetString("FindReplaceForm_SearchInSelectionCheckBox_Text")
    searchTypeCheckBox.Text = SR.GetString("FindReplaceForm_SearchTypeCheckBox_Text")
    searchTypeDropDownList.Properties.Items.AddRange(New Object() {SR.GetString("FindReplaceForm_SearchTypeDropDownList_Item_RegularExpressions"), SR.GetString("FindReplaceForm_SearchTypeDropDownList_Item_Wildcards")})
    searchUpCheckBox.Text = SR.GetString("FindReplaceForm_SearchUpCheckBox_Text")
    ' This runs only after the items exist. UpdateUIFromFindReplaceOptions then overrides it from
    ' the options.
    searchTypeDropDownList.SelectedIndex = 0

    ' Copy settings from options object
    UpdateUIFromFindReplaceOptions()

    ' The actions may show message boxes; after each one the form keeps a context of its own.
    For Each actionButton In {findButton, markAllButton, replaceButton, replaceAllButton}
      AddHandler actionButton.Click, AddressOf KeepOwnApplicationContext
    Next
  End Sub

  '''
  ''' <summary>
  ''' Under Mono a modal dialog shown while the modal owner runs (this form's message boxes among
  ''' them) clears the owner's application context, and Mono then hands every activation of a form
  ''' with the same, empty, context back to the modal owner, so this form never got the keyboard
  ''' again. A context of its own keeps it apart. Other runtimes have no such field.
  ''' </summary>
  '''
  Private Sub KeepOwnApplicationContext(sender As Object, e As EventArgs)
    Dim contextField = GetType(Form).GetField("context", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
    If contextField?.FieldType Is GetType(ApplicationContext) Then contextField.SetValue(Me, New ApplicationContext())
  End Sub

  Private Sub closeButton_Click(sender As Object, e As EventArgs) Handles closeButton.Click
    Me.Close()
  End Sub

  Private Sub findButton_Click(sender As Object, e As EventArgs) Handles findButton.Click
    ' Update the find options
    UpdateFindReplaceOptionsFromUI()

    If syntaxEditor_Renamed IsNot Nothing Then
      OnStatusChanged(New FindReplaceStatusChangeEventArgs(FindReplaceStatusChangeType.FindBeginning, options_Renamed))

      ' Search for the text
      Dim result As FindReplaceResultSet
      ' Any exception from the search is shown to the user and the handler returns, so result is
      ' never read unassigned.
      Try
        result = syntaxEditor_Renamed.SelectedView.FindReplace.Find(options_Renamed)
      Catch ex As Exception
        System.Windows.Forms.MessageBox.Show(Me, SR.GetString("FindReplaceForm_Error_Message") + vbCrLf + ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.[Error])
        Return
      End Try

      ' This status is raised in addition to whichever message box follows.
      If result.PastDocumentEnd Then
        OnStatusChanged(New FindReplaceStatusChangeEventArgs(FindReplaceStatusChangeType.PastDocumentEnd, options_Renamed))
      End If

      ' Check for wrapping matches
      If result.PastSearchStartOffset Then
        System.Windows.Forms.MessageBox.Show(Me, SR.GetString("FindReplaceForm_PastSearchStartOffset_Message"), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
      ElseIf result.Count = 0 Then
        System.Windows.Forms.MessageBox.Show(Me, SR.GetString("FindReplaceForm_NotFound_Message"), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
      End If
    End If
  End Sub

  Private Sub findTextBox_TextChanged(sender As Object, e As EventArgs) Handles findTextBox.TextChanged
    ' Every action requires non-empty find text. The designer starts these buttons disabled, which
    ' matches empty initial text.
    findButton.Enabled = (findTextBox.Text.Length > 0)
    replaceButton.Enabled = findButton.Enabled
    replaceAllButton.Enabled = (findTextBox.Text.Length > 0)
    markAllButton.Enabled = replaceAllButton.Enabled
  End Sub

  Private Sub findInsertButton_Click(sender As Object, e As EventArgs) Handles findInsertButton.Click
    ' Create pop-up menu
    Dim popupMenu As New OwnerDrawContextMenu
    If searchTypeDropDownList.SelectedIndex = 0 Then
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_SingleCharacter"), -1, AddressOf menuItem_Click, Shortcut.None, "."))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_ZeroOrMore"), -1, AddressOf menuItem_Click, Shortcut.None, "*"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_OneOrMore"), -1, AddressOf menuItem_Click, Shortcut.None, "+"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem("-"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_BeginningOfLine"), -1, AddressOf menuItem_Click, Shortcut.None, "^"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_EndOfLine"), -1, AddressOf menuItem_Click, Shortcut.None, "$"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_WordBoundary"), -1, AddressOf menuItem_Click, Shortcut.None, "\b"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_Whitespace"), -1, AddressOf menuItem_Click, Shortcut.None, "\s"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_LineBreak"), -1, AddressOf menuItem_Click, Shortcut.None, "\n"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem("-"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_OneCharacterInSet"), -1, AddressOf menuItem_Click, Shortcut.None, "[ ]"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_OneCharacterNotInSet"), -1, AddressOf menuItem_Click, Shortcut.None, "[^ ]"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_Or"), -1, AddressOf menuItem_Click, Shortcut.None, "|"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_CharacterEscape"), -1, AddressOf menuItem_Click, Shortcut.None, "\"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_RegularExpression_Group"), -1, AddressOf menuItem_Click, Shortcut.None, "( )"))
    Else
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_Wildcard_ZeroOrMore"), -1, AddressOf menuItem_Click, Shortcut.None, "*"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_Wildcard_AnySingleCharacter"), -1, AddressOf menuItem_Click, Shortcut.None, "?"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_Wildcard_AnySingleDigit"), -1, AddressOf menuItem_Click, Shortcut.None, "#"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_Wildcard_OneCharacterInSet"), -1, AddressOf menuItem_Click, Shortcut.None, "[ ]"))
      popupMenu.MenuItems.Add(New OwnerDrawMenuItem(SR.GetString("FindReplaceForm_Wildcard_OneCharacterNotInSet"), -1, AddressOf menuItem_Click, Shortcut.None, "[! ]"))
    End If

    ' Show pop-up menu
    popupMenu.Show(findInsertButton, New Point(findInsertButton.ClientRectangle.Right, findInsertButton.ClientRectangle.Top))
  End Sub

  Private Sub markAllButton_Click(sender As Object, e As EventArgs) Handles markAllButton.Click
    ' Update the find options
    UpdateFindReplaceOptionsFromUI()

    If syntaxEditor_Renamed IsNot Nothing Then
      ' Mark all
      Dim result As FindReplaceResultSet
      Try
        ' The designer makes this box checked and hidden, and nothing here changes it, so the
        ' first branch is the one taken.
        If markWithCheckBox.Checked = True Then
          result = syntaxEditor_Renamed.SelectedView.FindReplace.MarkAll(options_Renamed)
        Else
          result = syntaxEditor_Renamed.SelectedView.FindReplace.MarkAll(options_Renamed, GetType(GrammarErrorSpanIndicator))
        End If
      Catch ex As Exception
        System.Windows.Forms.MessageBox.Show(Me, SR.GetString("FindReplaceForm_Error_Message") + vbCrLf + ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.[Error])
        Return
      End Try

      If result.Count = 0 Then
        System.Windows.Forms.MessageBox.Show(Me, SR.GetString("FindReplaceForm_NotFound_Message"), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
      End If
    End If
  End Sub

  Private Sub menuItem_Click(sender As Object, e As EventArgs)
    ' This replaces the current selection, or inserts at the caret. Bracket tokens arrive with a
    ' space as a placeholder to overwrite.
    findTextBox.SelectedText = DirectCast(sender, OwnerDrawMenuItem).Tag.ToString()
  End Sub

  Private Sub replaceButton_Click(sender As Object, e As EventArgs) Handles replaceButton.Click
    ' Update the find options
    UpdateFindReplaceOptionsFromUI()

    If syntaxEditor_Renamed IsNot Nothing Then
      OnStatusChanged(New FindReplaceStatusChangeEventArgs(FindReplaceStatusChangeType.ReplaceBeginning, options_Renamed))

      ' Replace the text
      Dim result As FindReplaceResultSet
      Try
        result = syntaxEditor_Renamed.SelectedView.FindReplace.Replace(options_Renamed)
      Catch ex As Exception
        System.Windows.Forms.MessageBox.Show(Me, SR.GetString("FindReplaceForm_Error_Message") + vbCrLf + ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.[Error])
        Return
      End Try

      If result.PastDocumentEnd Then
        OnStatusChanged(New FindReplaceStatusChangeEventArgs(FindReplaceStatusChangeType.PastDocumentEnd, options_Renamed))
      End If

      If result.Count = 0 Then
        ' No further match but a replacement was made on the way to the end gives the wrap message
        ' instead of "not found".
        If result.PastDocumentEnd AndAlso result.ReplaceOccurred Then
          System.Windows.Forms.MessageBox.Show(Me, SR.GetString("FindReplaceForm_PastSearchStartOffset_Message"), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
          System.Windows.Forms.MessageBox.Show(Me, SR.GetString("FindReplaceForm_NotFound_Message"), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
      End If
    End If
  End Sub

  Private Sub replaceAllButton_Click(sender As Object, e As EventArgs) Handles replaceAllButton.Click
    ' Update the find options
    UpdateFindReplaceOptionsFromUI()

    If syntaxEditor_Renamed IsNot Nothing Then
      ' Replace all
      Dim result As FindReplaceResultSet
      Try
        result = syntaxEditor_Renamed.SelectedView.FindReplace.ReplaceAll(options_Renamed)
      Catch ex As Exception
        System.Windows.Forms.MessageBox.Show(Me, SR.GetString("FindReplaceForm_Error_Message") + vbCrLf + ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.[Error])
        Return
      End Try

      If result.Count = 0 Then
        System.Windows.Forms.MessageBox.Show(Me, SR.GetString("FindReplaceForm_NotFound_Message"), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
      Else
        ' For example, 3 replacements give "3 " followed by the localized message.
        System.Windows.Forms.MessageBox.Show(Me, (result.Count & " ") + SR.GetString("FindReplaceForm_OccurrencesReplaced_Message"), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
      End If
    End If
  End Sub

  Private Sub searchTypeCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles searchTypeCheckBox.CheckedChanged
    ' The designer disables both controls, so they stay off until the box is ticked here or by
    ' loading options.
    findInsertButton.Enabled = searchTypeCheckBox.Checked
    searchTypeDropDownList.Enabled = searchTypeCheckBox.Checked
  End Sub

  '''
  ''' <summary>
  ''' Updates the <see cref="FindReplaceOptions"/> object from the user interface.
  ''' </summary>
  '''
  Private Sub UpdateFindReplaceOptionsFromUI()
    ' The options object is changed in place, so a caller holding the same instance sees these
    ' values.
    options_Renamed.FindText = findTextBox.Text
    options_Renamed.ReplaceText = replaceTextBox.Text

    options_Renamed.MatchCase = matchCaseCheckBox.Checked
    options_Renamed.MatchWholeWord = matchWholeWordCheckBox.Checked
    options_Renamed.SearchHiddenText = searchHiddenTextCheckBox.Checked
    options_Renamed.SearchInSelection = searchInSelectionCheckBox.Checked
    options_Renamed.SearchUp = searchUpCheckBox.Checked

    options_Renamed.SearchType = If(Not searchTypeCheckBox.Checked, FindReplaceSearchType.Normal, (If(searchTypeDropDownList.SelectedIndex = 0, FindReplaceSearchType.RegularExpression, FindReplaceSearchType.Wildcard)))
  End Sub

  '''
  ''' <summary>
  ''' Updates the user interface from the <see cref="FindReplaceOptions"/> object.
  ''' </summary>
  '''
  Private Sub UpdateUIFromFindReplaceOptions()
    findTextBox.Text = options_Renamed.FindText
    replaceTextBox.Text = options_Renamed.ReplaceText
    matchCaseCheckBox.Checked = options_Renamed.MatchCase
    matchWholeWordCheckBox.Checked = options_Renamed.MatchWholeWord
    searchUpCheckBox.Checked = options_Renamed.SearchUp
    searchHiddenTextCheckBox.Checked = options_Renamed.SearchHiddenText
    searchInSelectionCheckBox.Checked = options_Renamed.SearchInSelection

    searchTypeCheckBox.Checked = ((CInt(options_Renamed.SearchType)) <> 0)
    ' Normal and RegularExpression both select index 0, so an unticked box still leaves the list
    ' on regular expressions.
    searchTypeDropDownList.SelectedIndex = If(options_Renamed.SearchType <> FindReplaceSearchType.Wildcard, 0, 1)
  End Sub


  '''
  ''' <summary>
  ''' Occurs when the form is activated in some way.
  ''' </summary>
  ''' <param name="e">An <see cref="EventArgs" /> that contains the event data.</param>
  '''
  Protected Overrides Sub OnActivated(e As EventArgs)
    MyBase.OnActivated(e)

    ' Selecting everything lets a new search term replace the old one as soon as the user types.
    findTextBox.SelectAll()
    findTextBox.Focus()
  End Sub

  '''
  ''' <summary>
  ''' Occurs before the form is about to be closed.
  ''' </summary>
  ''' <param name="e">A <see cref="CancelEventArgs"/> that contains the event data.</param>
  '''
  Protected Overrides Sub OnClosing(e As CancelEventArgs)
    ' This is raised on every close attempt, even though the form is hidden rather than disposed.
    OnStatusChanged(New FindReplaceStatusChangeEventArgs(FindReplaceStatusChangeType.DialogClosing, options_Renamed))

    ' The base call raises the Closing event before Cancel is forced to True, so a handler's
    ' choice of Cancel is overwritten.
    MyBase.OnClosing(e)

    ' Closing is always cancelled and the form is only hidden, so one instance lives on and can be
    ' shown again. Anything that must run only when the form is actually destroyed cannot go in
    ' this path.
    e.Cancel = True
    ' The owner is activated before hiding so focus goes back to it rather than to some other
    ' window.
    If Me.Owner IsNot Nothing Then Me.Owner.Activate()
    Me.Hide()
  End Sub

  '''
  ''' <summary>
  ''' Raises the <see cref="StatusChanged"/> event.
  ''' </summary>
  ''' <param name="e">A <see cref="FindReplaceStatusChangeEventArgs"/> that contains the event data.</param>
  '''
  Protected Overridable Sub OnStatusChanged(e As FindReplaceStatusChangeEventArgs)
    RaiseEvent StatusChanged(Me, e)
  End Sub

  '''
  ''' <summary>
  ''' Occurs when the <see cref="Visible"/> property changes.
  ''' </summary>
  ''' <param name="e">An <see cref="EventArgs" /> that contains the event data.</param>
  '''
  Protected Overrides Sub OnVisibleChanged(e As EventArgs)
    MyBase.OnVisibleChanged(e)

    ' Set UI from options when reactivating
    If Me.Visible Then
      ' The UI is reloaded from the options each time the form is shown, so edits the user made
      ' but never applied with a button are lost.
      UpdateUIFromFindReplaceOptions()
      KeepOwnApplicationContext(Me, e)
    End If
  End Sub


  '''
  ''' <summary>
  ''' Returns or sets the <see cref="FindReplaceOptions"/> this object represents.
  ''' </summary>
  ''' <value>The <see cref="FindReplaceOptions"/> this object represents.</value>
  ''' <exception cref="ArgumentNullException"><paramref name="value"/> is <c>null</c>.</exception>
  '''
  Public Property Options() As FindReplaceOptions
    Get
      Return options_Renamed
    End Get
    Set(value As FindReplaceOptions)
      ' Assigning new options refreshes the UI at once. Setting SyntaxEditor below refreshes
      ' nothing.
      If value Is Nothing Then Throw New ArgumentNullException("Options")
      options_Renamed = value
      UpdateUIFromFindReplaceOptions()
    End Set
  End Property

  '''
  ''' <summary>
  ''' Returns or sets the <see cref="SyntaxEditor"/> control to find and replace; or <c>null</c> to dynamically find/replace in the active document.
  ''' </summary>
  ''' <value>The <see cref="SyntaxEditor"/> control to find and replace; or <c>null</c> to dynamically find/replace in the active document.</value>
  '''
  Public Property SyntaxEditor() As ActiproSoftware.SyntaxEditor.SyntaxEditor
    Get
      Return syntaxEditor_Renamed
    End Get
    Set(value As ActiproSoftware.SyntaxEditor.SyntaxEditor)
      syntaxEditor_Renamed = value
    End Set
  End Property
End Class
End Namespace
