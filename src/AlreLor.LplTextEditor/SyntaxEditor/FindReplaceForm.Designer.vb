Namespace SyntaxEditor
Partial Class FindReplaceForm
  Inherits DevExpress.XtraEditors.XtraForm

  Public WithEvents findTextBox As DevExpress.XtraEditors.TextEdit
  Private WithEvents findButton As DevExpress.XtraEditors.SimpleButton
  Private findWhatLabel As DevExpress.XtraEditors.LabelControl
  Private WithEvents searchTypeCheckBox As DevExpress.XtraEditors.CheckEdit
  Private searchTypeDropDownList As DevExpress.XtraEditors.ComboBoxEdit
  Private matchCaseCheckBox As DevExpress.XtraEditors.CheckEdit
  Private matchWholeWordCheckBox As DevExpress.XtraEditors.CheckEdit
  Private searchUpCheckBox As DevExpress.XtraEditors.CheckEdit
  Private WithEvents replaceButton As DevExpress.XtraEditors.SimpleButton
  Private WithEvents replaceAllButton As DevExpress.XtraEditors.SimpleButton
  Private WithEvents markAllButton As DevExpress.XtraEditors.SimpleButton
  Private WithEvents closeButton As DevExpress.XtraEditors.SimpleButton
  Private replaceWithLabel As DevExpress.XtraEditors.LabelControl
  Private replaceTextBox As DevExpress.XtraEditors.TextEdit
  Private markWithCheckBox As DevExpress.XtraEditors.CheckEdit
  Private searchInSelectionCheckBox As DevExpress.XtraEditors.CheckEdit
  Private searchHiddenTextCheckBox As DevExpress.XtraEditors.CheckEdit
  Private WithEvents findInsertButton As DevExpress.XtraEditors.SimpleButton
  Private components As System.ComponentModel.Container = Nothing

  ''' <summary>
  ''' Releases the resources used by the form.
  ''' </summary>
  ''' <param name="disposing">Indicates whether the method call comes from a
  ''' Dispose method (its value is <c>true</c>) or from a finalizer (its value is <c>false</c>).</param>
  Protected Overloads Overrides Sub Dispose(disposing As Boolean)
    If disposing Then
      If components IsNot Nothing Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

#Region "Windows Form Designer generated code"
  '''
  ''' <summary>
  ''' Required method for Designer support - do not modify
  ''' the contents of this method with the code editor.
  ''' </summary>
  '''
  Private Sub InitializeComponent()
    Me.findTextBox = New DevExpress.XtraEditors.TextEdit()
    Me.findButton = New DevExpress.XtraEditors.SimpleButton()
    Me.findWhatLabel = New DevExpress.XtraEditors.LabelControl()
    Me.searchTypeCheckBox = New DevExpress.XtraEditors.CheckEdit()
    Me.searchTypeDropDownList = New DevExpress.XtraEditors.ComboBoxEdit()
    Me.matchCaseCheckBox = New DevExpress.XtraEditors.CheckEdit()
    Me.matchWholeWordCheckBox = New DevExpress.XtraEditors.CheckEdit()
    Me.searchUpCheckBox = New DevExpress.XtraEditors.CheckEdit()
    Me.replaceButton = New DevExpress.XtraEditors.SimpleButton()
    Me.replaceAllButton = New DevExpress.XtraEditors.SimpleButton()
    Me.markAllButton = New DevExpress.XtraEditors.SimpleButton()
    Me.closeButton = New DevExpress.XtraEditors.SimpleButton()
    Me.replaceWithLabel = New DevExpress.XtraEditors.LabelControl()
    Me.replaceTextBox = New DevExpress.XtraEditors.TextEdit()
    Me.markWithCheckBox = New DevExpress.XtraEditors.CheckEdit()
    Me.searchInSelectionCheckBox = New DevExpress.XtraEditors.CheckEdit()
    Me.searchHiddenTextCheckBox = New DevExpress.XtraEditors.CheckEdit()
    Me.findInsertButton = New DevExpress.XtraEditors.SimpleButton()
    Me.SuspendLayout()
    '
    'findTextBox
    '
    Me.findTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.findTextBox.Location = New System.Drawing.Point(101, 9)
    Me.findTextBox.Name = "findTextBox"
    Me.findTextBox.Size = New System.Drawing.Size(243, 21)
    Me.findTextBox.TabIndex = 1
    '
    'findButton
    '
    Me.findButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.findButton.Enabled = False
    Me.findButton.Location = New System.Drawing.Point(374, 9)
    Me.findButton.Name = "findButton"
    Me.findButton.Size = New System.Drawing.Size(75, 24)
    Me.findButton.TabIndex = 13
    Me.findButton.Text = "&Find Next"
    '
    'findWhatLabel
    '
    Me.findWhatLabel.AutoSize = True
    Me.findWhatLabel.Location = New System.Drawing.Point(8, 11)
    Me.findWhatLabel.Name = "findWhatLabel"
    Me.findWhatLabel.Size = New System.Drawing.Size(58, 13)
    Me.findWhatLabel.TabIndex = 0
    Me.findWhatLabel.Text = "Find what:"
    '
    'searchTypeCheckBox
    '
    Me.searchTypeCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.searchTypeCheckBox.Location = New System.Drawing.Point(11, 153)
    Me.searchTypeCheckBox.Name = "searchTypeCheckBox"
    Me.searchTypeCheckBox.Size = New System.Drawing.Size(58, 26)
    Me.searchTypeCheckBox.TabIndex = 8
    Me.searchTypeCheckBox.Text = "Use"
    '
    'searchTypeDropDownList
    '
    Me.searchTypeDropDownList.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.searchTypeDropDownList.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
    Me.searchTypeDropDownList.Enabled = False
    Me.searchTypeDropDownList.Location = New System.Drawing.Point(58, 154)
    Me.searchTypeDropDownList.Name = "searchTypeDropDownList"
    Me.searchTypeDropDownList.Size = New System.Drawing.Size(267, 21)
    Me.searchTypeDropDownList.TabIndex = 9
    '
    'matchCaseCheckBox
    '
    Me.matchCaseCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.matchCaseCheckBox.Location = New System.Drawing.Point(11, 82)
    Me.matchCaseCheckBox.Name = "matchCaseCheckBox"
    Me.matchCaseCheckBox.Size = New System.Drawing.Size(260, 25)
    Me.matchCaseCheckBox.TabIndex = 5
    Me.matchCaseCheckBox.Text = "Match case"
    '
    'matchWholeWordCheckBox
    '
    Me.matchWholeWordCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.matchWholeWordCheckBox.Location = New System.Drawing.Point(11, 104)
    Me.matchWholeWordCheckBox.Name = "matchWholeWordCheckBox"
    Me.matchWholeWordCheckBox.Size = New System.Drawing.Size(260, 26)
    Me.matchWholeWordCheckBox.TabIndex = 6
    Me.matchWholeWordCheckBox.Text = "Match whole word"
    '
    'searchUpCheckBox
    '
    Me.searchUpCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.searchUpCheckBox.Location = New System.Drawing.Point(11, 127)
    Me.searchUpCheckBox.Name = "searchUpCheckBox"
    Me.searchUpCheckBox.Size = New System.Drawing.Size(260, 26)
    Me.searchUpCheckBox.TabIndex = 7
    Me.searchUpCheckBox.Text = "Search up"
    '
    'replaceButton
    '
    Me.replaceButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.replaceButton.Enabled = False
    Me.replaceButton.Location = New System.Drawing.Point(374, 37)
    Me.replaceButton.Name = "replaceButton"
    Me.replaceButton.Size = New System.Drawing.Size(75, 24)
    Me.replaceButton.TabIndex = 14
    Me.replaceButton.Text = "&Replace"
    '
    'replaceAllButton
    '
    Me.replaceAllButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.replaceAllButton.Enabled = False
    Me.replaceAllButton.Location = New System.Drawing.Point(374, 66)
    Me.replaceAllButton.Name = "replaceAllButton"
    Me.replaceAllButton.Size = New System.Drawing.Size(75, 24)
    Me.replaceAllButton.TabIndex = 15
    Me.replaceAllButton.Text = "Replace &All"
    '
    'markAllButton
    '
    Me.markAllButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.markAllButton.Enabled = False
    Me.markAllButton.Location = New System.Drawing.Point(374, 95)
    Me.markAllButton.Name = "markAllButton"
    Me.markAllButton.Size = New System.Drawing.Size(75, 25)
    Me.markAllButton.TabIndex = 16
    Me.markAllButton.Text = "&Mark All"
    '
    'closeButton
    '
    Me.closeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.closeButton.Location = New System.Drawing.Point(374, 124)
    Me.closeButton.Name = "closeButton"
    Me.closeButton.Size = New System.Drawing.Size(75, 25)
    Me.closeButton.TabIndex = 17
    Me.closeButton.Text = "Close"
    '
    'replaceWithLabel
    '
    Me.replaceWithLabel.AutoSize = True
    Me.replaceWithLabel.Location = New System.Drawing.Point(8, 39)
    Me.replaceWithLabel.Name = "replaceWithLabel"
    Me.replaceWithLabel.Size = New System.Drawing.Size(72, 13)
    Me.replaceWithLabel.TabIndex = 3
    Me.replaceWithLabel.Text = "Replace with:"
    '
    'replaceTextBox
    '
    Me.replaceTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.replaceTextBox.Location = New System.Drawing.Point(101, 36)
    Me.replaceTextBox.Name = "replaceTextBox"
    Me.replaceTextBox.Size = New System.Drawing.Size(265, 21)
    Me.replaceTextBox.TabIndex = 4
    '
    'markWithCheckBox
    '
    Me.markWithCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.markWithCheckBox.Checked = True
    Me.markWithCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
    Me.markWithCheckBox.Location = New System.Drawing.Point(203, 127)
    Me.markWithCheckBox.Name = "markWithCheckBox"
    Me.markWithCheckBox.Size = New System.Drawing.Size(156, 26)
    Me.markWithCheckBox.TabIndex = 12
    Me.markWithCheckBox.Text = "Mark with bookmarks"
    Me.markWithCheckBox.Visible = False
    '
    'searchInSelectionCheckBox
    '
    Me.searchInSelectionCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.searchInSelectionCheckBox.Location = New System.Drawing.Point(203, 104)
    Me.searchInSelectionCheckBox.Name = "searchInSelectionCheckBox"
    Me.searchInSelectionCheckBox.Size = New System.Drawing.Size(156, 26)
    Me.searchInSelectionCheckBox.TabIndex = 11
    Me.searchInSelectionCheckBox.Text = "Search in selection"
    '
    'searchHiddenTextCheckBox
    '
    Me.searchHiddenTextCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.searchHiddenTextCheckBox.Checked = True
    Me.searchHiddenTextCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
    Me.searchHiddenTextCheckBox.Location = New System.Drawing.Point(203, 82)
    Me.searchHiddenTextCheckBox.Name = "searchHiddenTextCheckBox"
    Me.searchHiddenTextCheckBox.Size = New System.Drawing.Size(156, 25)
    Me.searchHiddenTextCheckBox.TabIndex = 10
    Me.searchHiddenTextCheckBox.Text = "Search hidden text"
    '
    'findInsertButton
    '
    Me.findInsertButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.findInsertButton.Enabled = False
    Me.findInsertButton.Location = New System.Drawing.Point(347, 8)
    Me.findInsertButton.Name = "findInsertButton"
    Me.findInsertButton.Size = New System.Drawing.Size(20, 23)
    Me.findInsertButton.TabIndex = 2
    Me.findInsertButton.Text = ">"
    '
    'FindReplaceForm
    '
    Me.AcceptButton = Me.findButton
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
    Me.CancelButton = Me.closeButton
    Me.ClientSize = New System.Drawing.Size(457, 185)
    Me.Controls.Add(Me.findInsertButton)
    Me.Controls.Add(Me.searchHiddenTextCheckBox)
    Me.Controls.Add(Me.searchInSelectionCheckBox)
    Me.Controls.Add(Me.markWithCheckBox)
    Me.Controls.Add(Me.replaceWithLabel)
    Me.Controls.Add(Me.findWhatLabel)
    Me.Controls.Add(Me.replaceTextBox)
    Me.Controls.Add(Me.closeButton)
    Me.Controls.Add(Me.markAllButton)
    Me.Controls.Add(Me.replaceAllButton)
    Me.Controls.Add(Me.replaceButton)
    Me.Controls.Add(Me.searchUpCheckBox)
    Me.Controls.Add(Me.matchWholeWordCheckBox)
    Me.Controls.Add(Me.matchCaseCheckBox)
    Me.Controls.Add(Me.searchTypeDropDownList)
    Me.Controls.Add(Me.searchTypeCheckBox)
    Me.Controls.Add(Me.findButton)
    Me.Controls.Add(Me.findTextBox)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "FindReplaceForm"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Find/Replace"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
#End Region

End Class
End Namespace
