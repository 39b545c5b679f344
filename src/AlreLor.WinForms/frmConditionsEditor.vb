' Builds its controls in code and keeps the list in step with the grid view's FormatConditions
' collection, which it edits directly. ColumnConditions filters that collection down to this
' column. FillList rebuilds the list from it and chooses a selection, and the selection change
' loads the chosen rule into ConditionsItem1. Add and Remove change the view's collection, then
' refill the list and call LayoutChanged so the grid repaints. Edits made in ConditionsItem1 come
' back through RefreshValues, which refreshes the list text and the grid.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid

''' <summary>
''' Edits the conditional formatting rules of one grid column: the rules of the column are
''' listed, a new rule can be added or the selected one removed, and the selected rule is edited
''' in a ConditionsItem (condition, values, expression, appearance, whole row).
''' </summary>
Public Class frmConditionsEditor
    Inherits XtraForm

    Private ReadOnly m_Column As GridColumn
    Private ReadOnly m_View As GridView

    Friend WithEvents lstConditions As ListBox
    Friend WithEvents btnAdd As SimpleButton
    Friend WithEvents btnRemove As SimpleButton
    Friend WithEvents btnClose As SimpleButton
    Friend WithEvents ConditionsItem1 As ConditionsItem

    Public Sub New(column As GridColumn, owner As Form)
        m_Column = column
        ' Nothing when no column is given or the column's view is not a GridView; the list then
        ' stays empty, and Add and Remove stay disabled.
        m_View = TryCast(column?.View, GridView)
        Me.Owner = owner

        lstConditions = New ListBox() With {.Location = New Point(12, 12), .Size = New Size(200, 300), .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Bottom, .IntegralHeight = False}
        btnAdd = New SimpleButton() With {.Text = "Add", .Location = New Point(12, 320), .Width = 97, .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom}
        btnRemove = New SimpleButton() With {.Text = "Remove", .Location = New Point(115, 320), .Width = 97, .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom}
        ConditionsItem1 = New ConditionsItem() With {.Location = New Point(224, 12), .Size = New Size(420, 300), .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom}
        btnClose = New SimpleButton() With {.Text = "Close", .DialogResult = DialogResult.OK, .Location = New Point(569, 320), .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
        Me.ClientSize = New Size(656, 354)
        Me.Controls.AddRange({lstConditions, btnAdd, btnRemove, ConditionsItem1, btnClose})
        Me.AcceptButton = btnClose
        Me.CancelButton = btnClose
        ' The caption is used when set; otherwise the field name is used, and with no column the
        ' title ends after the colon.
        Me.Text = "Conditional formatting: " & If(m_Column Is Nothing, "", If(String.IsNullOrEmpty(m_Column.Caption), m_Column.FieldName, m_Column.Caption))
        btnAdd.Enabled = m_View IsNot Nothing
        ' Passing Nothing selects the first rule, if the column has any.
        FillList(Nothing)
    End Sub

    Private Function ColumnConditions() As List(Of StyleFormatCondition)
        Dim list As New List(Of StyleFormatCondition)
        If m_View Is Nothing Then Return list
        For Each c As StyleFormatCondition In m_View.FormatConditions
            ' Compared by reference, so rules bound to another column or to no column are left
            ' out.
            If c.Column Is m_Column Then list.Add(c)
        Next
        Return list
    End Function

    Private Shared Function DescribeCondition(c As StyleFormatCondition) As String
        Select Case c.Condition
            Case FormatConditionEnum.Expression
                Return "Expression: " & c.Expression
            Case FormatConditionEnum.Between, FormatConditionEnum.NotBetween
                ' The enum name comes first, e.g. "Between 1 and 5"; other non-expression
                ' conditions show only Value1.
                Return $"{c.Condition} {c.Value1} and {c.Value2}"
            Case Else
                Return $"{c.Condition} {c.Value1}"
        End Select
    End Function

    Private Sub FillList(selected As StyleFormatCondition)
        lstConditions.Items.Clear()
        For Each c In ColumnConditions()
            lstConditions.Items.Add(New ConditionEntry(c))
        Next
        Dim index As Integer = -1
        For i = 0 To lstConditions.Items.Count - 1
            ' The rule to reselect is found by reference to the condition object.
            If CType(lstConditions.Items(i), ConditionEntry).Condition Is selected Then index = i
        Next
        ' When the requested rule is not in the list, or none was given, the first entry is used;
        ' an empty list keeps -1.
        If index < 0 AndAlso lstConditions.Items.Count > 0 Then index = 0
        lstConditions.SelectedIndex = index
        ' With no selection the editor is cleared here directly.
        If index < 0 Then ConditionsItem1.InitItem(Nothing)
        btnRemove.Enabled = index >= 0
    End Sub

    Private Class ConditionEntry
        Public ReadOnly Condition As StyleFormatCondition
        Public Sub New(c As StyleFormatCondition)
            Condition = c
        End Sub
        Public Overrides Function ToString() As String
            Return DescribeCondition(Condition)
        End Function
    End Class

    Private Sub lstConditions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstConditions.SelectedIndexChanged
        Dim entry = TryCast(lstConditions.SelectedItem, ConditionEntry)
        ConditionsItem1.InitItem(entry?.Condition)
        btnRemove.Enabled = entry IsNot Nothing
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Try
            ' A new rule starts as Equal with no values and a light yellow back colour;
            ' UseBackColor must be set or the colour is not applied.
            Dim c As New StyleFormatCondition(FormatConditionEnum.Equal, m_Column, Nothing, Nothing)
            c.Appearance.BackColor = Color.LightYellow
            c.Appearance.Options.UseBackColor = True
            ' m_View is set here because Add is enabled only when a GridView was found.
            m_View.FormatConditions.Add(c)
            ' Passing the new rule selects it, so it opens straight away in the editor.
            FillList(c)
            ' Repaints the grid with the changed rules.
            m_View.LayoutChanged()
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        Dim entry = TryCast(lstConditions.SelectedItem, ConditionEntry)
        If entry Is Nothing Then Return
        ' The rule is removed from the view itself, so the change reaches the grid and not only
        ' this list.
        m_View.FormatConditions.Remove(entry.Condition)
        FillList(Nothing)
        m_View.LayoutChanged()
    End Sub

    Private Sub ConditionsItem1_RefreshValues(sender As Object, e As EventArgs) Handles ConditionsItem1.RefreshValues
        Dim index As Integer = lstConditions.SelectedIndex
        ' Assigning the item to itself makes the ListBox call ToString again, so the description
        ' shows the edited condition.
        If index >= 0 Then lstConditions.Items(index) = lstConditions.Items(index)
        ' The null check is kept because RefreshValues can be raised even when the form has no
        ' view.
        m_View?.LayoutChanged()
    End Sub
End Class
