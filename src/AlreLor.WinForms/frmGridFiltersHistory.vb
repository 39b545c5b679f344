Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraTreeList.Nodes

''' <summary>
''' The filter history of the grids: every filter a grid view gets is listed with its time.
''' Double-clicking an entry, or stepping back and forth with PreviousFilter and NextFilter,
''' applies that filter to its grid again.
''' </summary>
Public Class frmGridFiltersHistory
    Inherits XtraForm

    Friend WithEvents UcFilterHistory1 As ucFilterHistory

    ''' <summary>
    ''' The entries in the order they were made, and the position of the one applied last.
    ''' </summary>
    Private ReadOnly m_History As New List(Of TreeListNode)
    Private m_Position As Integer = -1
    Private m_Applying As Boolean = False

    Public Sub New()
        UcFilterHistory1 = New ucFilterHistory() With {.Dock = DockStyle.Fill}
        Me.Controls.Add(UcFilterHistory1)
        Me.ClientSize = New Size(328, 238)
        Me.Text = "Filter history"
        Me.FormBorderStyle = FormBorderStyle.SizableToolWindow
        Me.ShowInTaskbar = False
        Me.TopMost = True
    End Sub

    ''' <summary>
    ''' The window only hides when closed, so the history stays.
    ''' </summary>
    Private Sub frmGridFiltersHistory_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Records the view's new filter (an empty filter too, as it can be gone back to).
    ''' </summary>
    Public Sub GridView_ColumnFilterChangedHandler(sender As Object, e As EventArgs)
        If m_Applying Then Return
        Dim view As GridView = TryCast(sender, GridView)
        If view Is Nothing Then Return
        Dim filter As String = If(view.ActiveFilterString, "")
        If m_Position >= 0 AndAlso m_Position < m_History.Count Then
            Dim current = m_History(m_Position)
            If current.Tag Is view AndAlso CStr(current(0)) = filter Then Return
        End If
        Dim node = UcFilterHistory1.TreeList1.AppendNode(New Object() {filter, Date.Now}, CType(Nothing, TreeListNode))
        node.Tag = view
        ' A new filter after stepping back drops the entries that were ahead of it.
        If m_Position < m_History.Count - 1 Then m_History.RemoveRange(m_Position + 1, m_History.Count - m_Position - 1)
        m_History.Add(node)
        m_Position = m_History.Count - 1
    End Sub

    Public Sub PreviousFilter()
        If m_Position > 0 Then ApplyEntry(m_Position - 1)
    End Sub

    Public Sub NextFilter()
        If m_Position < m_History.Count - 1 Then ApplyEntry(m_Position + 1)
    End Sub

    Private Sub ApplyEntry(index As Integer)
        Dim node = m_History(index)
        Dim view As GridView = TryCast(node.Tag, GridView)
        m_Position = index
        If view Is Nothing OrElse view.IsDisposing Then Return
        ApplyFilter(view, CStr(node(0)))
    End Sub

    Private Sub ApplyFilter(view As GridView, filter As String)
        m_Applying = True
        Try
            view.ActiveFilterString = filter
        Finally
            m_Applying = False
        End Try
    End Sub

    Private Sub UcFilterHistory1_FilterSelected(sender As GridView, Filter As String) Handles UcFilterHistory1.FilterSelected
        Dim node = If(UcFilterHistory1.TreeList1.Selection.Count > 0, UcFilterHistory1.TreeList1.Selection(0), Nothing)
        Dim index As Integer = m_History.IndexOf(node)
        If index >= 0 Then m_Position = index
        ApplyFilter(sender, Filter)
    End Sub
End Class
