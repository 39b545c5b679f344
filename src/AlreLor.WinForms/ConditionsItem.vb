' Edits one StyleFormatCondition of a DevExpress grid. InitItem loads the condition into the
' operator combo box, the row check box, the appearance property grid and two value editors. User
' edits are written back to the condition, and value and operator changes raise RefreshValues. The
' init flag is raised while the control assigns editor values itself, so the change and validation
' handlers ignore those assignments. CreateValues picks the editor kind from the column type, and
' SetEnabledControls then enables only what the chosen operator uses.
Imports DevExpress.XtraGrid
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Public Class ConditionsItem

    ''' <summary>
    ''' The value editors for Value1 and Value2, always created, replaced and disposed as a pair;
    ''' they stay Nothing until InitItem receives a non-null condition.
    ''' </summary>
    Private be1 As BaseEdit = Nothing
    Private be2 As BaseEdit = Nothing
    Private item As StyleFormatCondition = Nothing
    ''' <summary>
    ''' True while the control itself is writing to its editors, so the event handlers skip writing
    ''' back to the condition.
    ''' </summary>
    Private init As Boolean = False

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        InitializeComponent()
        Me.BackColor = Color.Transparent
        InitConditions()
    End Sub

    Public Event RefreshValues As EventHandler

    Private Sub InitConditions()
        ' One combo item per FormatConditionEnum member: its name as text, the enum value as
        ' EditValue and no image (-1).
        Dim values As Array = [Enum].GetValues(GetType(FormatConditionEnum))
        For Each v In values
            Me.icbCondition.Properties.Items.Add(New ImageComboBoxItem(v.ToString(), v, -1))
        Next
    End Sub
    Private Sub SetCheckEditStyle(ByVal be As BaseEdit, ByVal s As String)
        Dim ce As CheckEdit = CType(be, CheckEdit)
        ' Lets the check box also take a third, indeterminate state.
        ce.Properties.AllowGrayed = True
        ce.Text = s
    End Sub
    Private Sub SetDateEditStyle(ByVal be As BaseEdit, ByVal s As String)
        Dim de As DateEdit = CType(be, DateEdit)
        de.Properties.DisplayFormat.FormatString = "G"
        de.Properties.EditFormat.FormatString = "G"
        de.Properties.EditMask = ""
        de.Text = s
    End Sub
    Private Sub SetSpinStyle(ByVal be As BaseEdit, ByVal type As Type)
        Dim se As SpinEdit = CType(be, SpinEdit)
        ' Substring test on the concatenated names: a type whose full name occurs in the string,
        ' such as System.Int32, switches to integer input, while Decimal or Double stay float.
        If "System.Int16System.Int32System.Int64System.Byte".IndexOf(type.ToString) > -1 Then
            se.Properties.IsFloatValue = False
        End If
    End Sub
    ''' <summary>
    ''' Each branch disposes an existing pair of another kind, returns early when the pair already
    ''' has the right kind, and otherwise builds a new pair. The early return keeps the current
    ''' editors, their layout and their handlers.
    ''' </summary>
    Private Sub CreateValues(ByVal type As Type)
        If type.Equals(GetType(Boolean)) Then
            If be1 IsNot Nothing AndAlso TypeOf (be1) IsNot CheckEdit Then
                Me.Controls.Remove(be1)
                Me.Controls.Remove(be2)
                be1.Dispose()
                be2.Dispose()
            ElseIf be1 IsNot Nothing Then
                Return
            End If
            be1 = New CheckEdit
            be2 = New CheckEdit
            SetCheckEditStyle(be1, "Value1")
            SetCheckEditStyle(be2, "Value2")
            ' For Boolean the labels are hidden, and the check boxes sit at the label positions
            ' showing their own caption text.
            Me.lbVal2.Visible = False
            Me.lbVal1.Visible = Me.lbVal2.Visible
        ElseIf be1 IsNot Nothing AndAlso type.Equals(GetType(Date)) OrElse type.[Equals](GetType(Date)) Then
            If be1 IsNot Nothing AndAlso TypeOf (be1) IsNot DateEdit Then
                Me.Controls.Remove(be1)
                Me.Controls.Remove(be2)
                be1.Dispose()
                be2.Dispose()
            ElseIf be1 IsNot Nothing Then
                Return
            End If
            be1 = New DateEdit
            be2 = New DateEdit
            SetDateEditStyle(be1, "Value1")
            SetDateEditStyle(be2, "Value2")
        ElseIf type.IsValueType Then
            If be1 IsNot Nothing AndAlso TypeOf (be1) IsNot SpinEdit Then
                Me.Controls.Remove(be1)
                Me.Controls.Remove(be2)
                be1.Dispose()
                be2.Dispose()
            ElseIf be1 IsNot Nothing Then
                Return
            End If
            be1 = New SpinEdit()
            be2 = New SpinEdit()
            SetSpinStyle(be1, type)
            SetSpinStyle(be2, type)
        Else
            ' Exact name match, so a TextEdit subclass such as SpinEdit or DateEdit counts as a
            ' different kind and is replaced.
            If be1 IsNot Nothing AndAlso be1.[GetType]().Name <> "TextEdit" Then
                Me.Controls.Remove(be1)
                Me.Controls.Remove(be2)
                be1.Dispose()
                be2.Dispose()
            ElseIf be1 IsNot Nothing Then
                Return
            End If
            be1 = New TextEdit()
            be2 = New TextEdit()
        End If
        ' Condition combobox
        be2.Size = New Size(Me.icbCondition.Width, Me.icbCondition.Height)
        ' Value editors take the combo box's size.
        be1.Size = be2.Size
        If type.Equals(GetType(Boolean)) Then
            be1.Location = Me.lbVal1.Location
            be2.Location = Me.lbVal2.Location
        Else
            ' Other editors line up under the combo box, each on its label's row, and the labels
            ' become visible again.
            be1.Location = New Point(Me.icbCondition.Location.X, Me.lbVal1.Location.Y)
            be2.Location = New Point(Me.icbCondition.Location.X, Me.lbVal2.Location.Y)
            Me.lbVal1.Visible = True
            Me.lbVal2.Visible = True
        End If
        ' Reached only for freshly created editors, so each editor gets its handlers once.
        AddHandler be1.Validated, AddressOf val1_Validate
        AddHandler be2.Validated, AddressOf val2_Validate
        be1.TabIndex = 2
        be2.TabIndex = 3
        Me.Controls.Add(be1)
        Me.Controls.Add(be2)
    End Sub


    ''' <summary>
    ''' Passing Nothing disables the controls and clears the property grid, but the previous editors
    ''' stay visible. CreateValues has to run before the EditValue assignments, because be1 and be2
    ''' may still be Nothing.
    ''' </summary>
    Public Sub InitItem(ByVal item As StyleFormatCondition)
        Me.item = item
        init = True
        Dim disableAll As Boolean = item Is Nothing
        If Not disableAll Then
            CreateValues(item.Column.ColumnType)
            Me.ceRow.Checked = item.ApplyToRow
            Me.PropertyGridControl1.SelectedObject = item.Appearance
            Me.icbCondition.EditValue = item.Condition
            Me.be1.EditValue = item.Value1
            Me.be2.EditValue = item.Value2
        End If
        Me.icbCondition.Enabled = Not disableAll
        Me.SimpleButton1.Enabled = Me.icbCondition.Enabled
        Me.ceRow.Enabled = Me.icbCondition.Enabled
        SetEnabledControls()
        If disableAll Then
            ' Done after SetEnabledControls, which returns at once when there is no item.
            Me.PropertyGridControl1.SelectedObject = Nothing
        End If
        init = False
    End Sub

    Private Sub RaiseRefreshValues()
        RaiseEvent RefreshValues(Me, EventArgs.Empty)
    End Sub

    Private Function ShowExpressionEditor(ByVal condition As StyleFormatCondition) As Boolean
        Using form = New DevExpress.XtraEditors.Design.ConditionExpressionEditorForm(condition, Nothing)
            form.StartPosition = FormStartPosition.CenterParent
            If HelpersUI.ShowDialog(form, Me) = DialogResult.OK Then
                condition.Expression = form.Expression
                Return True
            End If
        End Using
        Return False
    End Function

    Private Sub icbCondition_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles icbCondition.SelectedIndexChanged
        If Not init AndAlso Me.item IsNot Nothing Then
            ' Stores the chosen enum member as its integer value.
            Me.item.Condition = CInt(Me.icbCondition.EditValue)
            SetEnabledControls()
            RaiseRefreshValues()
        End If
    End Sub

    Private Sub ceRow_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ceRow.CheckedChanged
        If Not init AndAlso Me.item IsNot Nothing Then Me.item.ApplyToRow = Me.ceRow.Checked
    End Sub

    ''' <summary>
    ''' Disables everything first, then enables by operator. Expression enables the button and opens
    ''' the editor at once when the expression is empty, which can also happen during InitItem. None
    ''' enables nothing, Between and NotBetween enable both editors, and any other operator enables
    ''' only be1.
    ''' </summary>
    Private Sub SetEnabledControls()
        If Me.item Is Nothing Then
            Return
        End If
        Me.SimpleButton1.Enabled = False
        If be1 IsNot Nothing Then
            be1.Enabled = False
        End If
        If be2 IsNot Nothing Then
            be2.Enabled = False
        End If
        If Me.item.Condition = FormatConditionEnum.Expression Then
            Me.SimpleButton1.Enabled = True
            If Me.item.Expression = "" Then
                ShowExpressionEditor(item)
            End If
        ElseIf Me.item.Condition = FormatConditionEnum.None Then
        ElseIf Me.item.Condition = FormatConditionEnum.Between Or Me.item.Condition = FormatConditionEnum.NotBetween Then
            be1.Enabled = True
            be2.Enabled = True
        Else
            be1.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Converts the input to the column type. If the conversion or the assignment throws, the
    ''' exception is swallowed and the stored value stays unchanged. The editor is then reset to the
    ''' stored value, so typing "abc" into an Int32 column reverts to the previous number.
    ''' RefreshValues is raised whether the conversion succeeds or fails.
    ''' </summary>
    Private Sub SetValue(ByVal value1 As Boolean, ByVal val As Object)
        Try
            If val IsNot Nothing Then val = Convert.ChangeType(val, Me.item.Column.ColumnType)
            If value1 Then
                Me.item.Value1 = val
            Else
                Me.item.Value2 = val
            End If
        Catch
        End Try
        ' Guards the handlers while the editor shows the stored value.
        init = True
        If value1 Then
            Me.be1.EditValue = Me.item.Value1
        Else
            Me.be2.EditValue = Me.item.Value2
        End If
        init = False
        RaiseRefreshValues()
    End Sub

    Private Sub val1_Validate(ByVal sender As Object, ByVal e As EventArgs)
        If Not init AndAlso Me.item IsNot Nothing Then
            SetValue(True, Me.be1.EditValue)
        End If
    End Sub

    Private Sub val2_Validate(ByVal sender As Object, ByVal e As EventArgs)
        If Not init AndAlso Me.item IsNot Nothing Then
            SetValue(False, Me.be2.EditValue)
        End If
    End Sub

    Private Sub ConditionsItem_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Lets the appearance property grid use its built-in default editors.
        PropertyGridControl1.OptionsBehavior.UseDefaultEditorsCollection = True
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Try
            ' The dialog's result is ignored here, and any exception goes to the application's
            ' handler.
            ShowExpressionEditor(item)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub
End Class
