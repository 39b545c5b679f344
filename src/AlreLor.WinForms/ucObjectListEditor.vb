' Shows the keys of a sorted dictionary in a list, and the value of the selected key in an editor
' beside it. Assigning ListOfObjects refills the list and selects the first key, which raises
' SelectedIndexChanged. That handler looks the key up, and ShowObject passes the object either to
' the property grid or, by late binding, to the custom editor.
Imports DevExpress.XtraEditors

''' <summary>
''' Edits a named list of objects: the names on the left, the selected object's properties on
''' the right. ObjectListUC may give another editor control for the selected object (it gets the
''' object through its SelectedObject property); Nothing uses the built-in property grid.
''' </summary>
Public Class ucObjectListEditor
    Inherits XtraUserControl

    Friend WithEvents lstNames As ListBox
    Friend WithEvents grdProperties As System.Windows.Forms.PropertyGrid
    Private ReadOnly m_Split As SplitContainer
    Private m_List As SortedDictionary(Of String, Object) = New SortedDictionary(Of String, Object)
    Private m_ObjectListUC As Control = Nothing

    Public Sub New()
        m_Split = New SplitContainer() With {.Dock = DockStyle.Fill, .SplitterDistance = 160}
        lstNames = New ListBox() With {.Dock = DockStyle.Fill, .IntegralHeight = False}
        grdProperties = New System.Windows.Forms.PropertyGrid() With {.Dock = DockStyle.Fill, .ToolbarVisible = False}
        m_Split.Panel1.Controls.Add(lstNames)
        m_Split.Panel2.Controls.Add(grdProperties)
        Me.Controls.Add(m_Split)
        Me.Size = New Size(500, 260)
    End Sub

    Public Property ListOfObjects As SortedDictionary(Of String, Object)
        Get
            Return m_List
        End Get
        Set(value As SortedDictionary(Of String, Object))
            ' Nothing is replaced by an empty dictionary, so the getter never returns Nothing and
            ' the selection handler always has a dictionary to search.
            m_List = If(value, New SortedDictionary(Of String, Object))
            lstNames.Items.Clear()
            For Each key In m_List.Keys
                lstNames.Items.Add(key)
            Next
            ' Selecting index 0 shows the first object through the selection handler, while an
            ' empty dictionary clears the editor directly.
            If lstNames.Items.Count > 0 Then lstNames.SelectedIndex = 0 Else ShowObject(Nothing)
        End Set
    End Property

    Public Property ObjectListUC As Control
        Get
            Return m_ObjectListUC
        End Get
        Set(value As Control)
            ' Only one custom editor is hosted at a time. The old one is taken out of the panel,
            ' and the grid is shown again when Nothing is assigned. The new editor receives an
            ' object only on the next selection change, so assign it before ListOfObjects.
            If m_ObjectListUC IsNot Nothing Then m_Split.Panel2.Controls.Remove(m_ObjectListUC)
            m_ObjectListUC = value
            grdProperties.Visible = value Is Nothing
            If value IsNot Nothing Then
                value.Dock = DockStyle.Fill
                m_Split.Panel2.Controls.Add(value)
            End If
        End Set
    End Property

    Private Sub ShowObject(obj As Object)
        If m_ObjectListUC Is Nothing Then
            grdProperties.SelectedObject = obj
        Else
            ' The custom control must expose a writable SelectedObject property; the call is
            ' resolved at run time and fails there otherwise.
            CallByName(m_ObjectListUC, "SelectedObject", CallType.Set, obj)
        End If
    End Sub

    Private Sub lstNames_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstNames.SelectedIndexChanged
        Dim key As String = TryCast(lstNames.SelectedItem, String)
        Dim obj As Object = Nothing
        ' A key removed from the dictionary after the list was filled leaves obj as Nothing, which
        ' clears the editor.
        If key IsNot Nothing Then m_List.TryGetValue(key, obj)
        ShowObject(obj)
    End Sub
End Class
