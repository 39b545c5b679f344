' Makes a grid view show string cells as their raw values, and gives its find panel a fixed-size
' "Set filter" button placed to the right of the find button. Clicking that button turns the
' find-panel text into a Contains filter over every column in the view's column collection. That
' filter is ANDed with any active filter already set, written to ActiveFilterString, and the
' find-panel filter is then cleared, so the search is kept only in the active filter.
Imports System.Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Controls
Imports DevExpress.Utils
Imports DevExpress.XtraGrid

Public Class GridViewEx
    Inherits GridView

    ''' <summary>
    ''' String columns skip display formatting and return the cell value's ToString, or Nothing for
    ''' a null value; all other column types use the base formatting.
    ''' </summary>
    Public Overrides Function GetRowCellDisplayText(rowHandle As Integer, column As GridColumn) As String
        If column.ColumnType Is GetType(String) Then
            Return GetRowCellValue(rowHandle, column)?.ToString
        End If

        Return (MyBase.GetRowCellDisplayText(rowHandle, column))
    End Function

    ''' <summary>
    ''' The grid calls this factory when it builds its find panel, which is how
    ''' GridControlFindPanelEx replaces the stock panel.
    ''' </summary>
    Protected Overrides Function CreateFindPanel(findPanelProperties As Object) As FindControl
        Return New GridControlFindPanelEx(Me, findPanelProperties)
    End Function
End Class

Public Class GridControlFindPanelEx
    Inherits FindControl

    ''' <summary>
    ''' Created and wired to MyCustomButton_Click in CustomizeLayoutControl.
    ''' </summary>
    Dim myCustomButton As SimpleButton

    Public Sub New(ByVal view As DevExpress.XtraGrid.Views.Base.ColumnView, ByVal properties As Object)
        MyBase.New(view, properties)
        ' Customization runs after the base constructor has built the panel's layout control, in
        ' the order buttons, editor, then layout.
        CustomizeControl()
    End Sub

    Private Sub CustomizeControl()
        CustomizeButtons()
        CustomizeEditor()
        CustomizeLayoutControl()
    End Sub

    ''' <summary>
    ''' Looks up a child control of the panel's layout control by its name, such as "btFind".
    ''' </summary>
    Private Function FindControl(ByVal controlName As String) As Control
        Return MyBase.layoutControl1.GetControlByName(controlName)
    End Function

    Private Sub CustomizeButtons()
    End Sub

    Private Sub CustomizeEditor()
    End Sub

    Private Sub be_ButtonClick(ByVal sender As Object, ByVal e As ButtonPressedEventArgs)
        If e.Button.Kind = ButtonPredefines.Close Then
            Using frm As Form = New Form()
                frm.ShowDialog()
            End Using
        End If
    End Sub

    Private Sub CustomizeLayoutControl()
        MyBase.LayoutControl1.OptionsCustomizationForm.ShowPropertyGrid = True
        Me.LayoutControl1.AllowCustomization = True

        ' реализуем собственный функционал для кнопки myCustomButton
        myCustomButton = New SimpleButton()
        myCustomButton.Text = "Set filter"
        AddHandler myCustomButton.Click, AddressOf MyCustomButton_Click

        ' The new item is inserted to the right of the layout item that hosts the control named
        ' "btFind".
        Dim itemButton As DevExpress.XtraLayout.LayoutControlItem = MyBase.LayoutControl1.AddItem("itmFilterBtn", myCustomButton, MyBase.LayoutControl1.GetItemByControl(FindControl("btFind")), DevExpress.XtraLayout.Utils.InsertType.Right)

        ' настраиваем размеры myCustomButton в layoutControl1
        itemButton.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        itemButton.Name = "itmFilterBtn"
        ' Max and min sizes are equal, so the button keeps a fixed 80 x 32 size.
        itemButton.MaxSize = New Size(80, 32)
        itemButton.MinSize = New Size(80, 32)
        itemButton.Padding = New DevExpress.XtraLayout.Utils.Padding(6)
        itemButton.TrimClientAreaToControl = True
        itemButton.ParentName = "Root"
        itemButton.StartNewLine = False
        itemButton.ControlAlignment = System.Drawing.ContentAlignment.MiddleLeft
    End Sub

    Private Sub MyCustomButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Nothing is built when the view has no columns.
            If Not View?.Columns?.Count > 0 Then Exit Sub
            Dim builder As New StringBuilder()

            ' An existing filter is wrapped in parentheses and ANDed, so the search narrows the
            ' current filter instead of replacing it.
            If Not String.IsNullOrWhiteSpace(View.ActiveFilterString) Then
                builder.Append("(")
                builder.Append(View.ActiveFilterString)
                builder.AppendLine(")")
                builder.AppendLine(" AND ")
            End If

            builder.Append("(")
            ' Single quotes are doubled for the criteria string literal, so O'Brien becomes
            ' 'O''Brien'.
            Dim text As String = FindFilterText.Replace("'", "''")
            Dim isFirstColumn As Boolean = True
            ' With columns Name and City, text "ab" and existing filter "[Id] > 5", the result is
            ' "([Id] > 5)", " AND ", then "(Contains([Name], 'ab') OR Contains([City], 'ab'))",
            ' each part ending in a line break.
            For Each col As GridColumn In View.Columns
                If Not isFirstColumn Then
                    builder.Append(" OR ")
                End If
                builder.Append("Contains([")
                builder.Append(col.FieldName)
                builder.Append(String.Format("], '{0}')", text))
                isFirstColumn = False
            Next col
            builder.AppendLine(")")
            View.ActiveFilterString = builder.ToString()
            ' The find filter is cleared so the same text is not also applied through the find
            ' panel.
            View.ApplyFindFilter("")
        Catch ex As Exception
            ' Errors go to the application handler rather than escaping the Click event.
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try

    End Sub
End Class
