' A user control that keeps a tree of past grid filters. Double-clicking an entry whose node Tag
' holds a live GridView raises FilterSelected with that view and the node's first-column text, and
' entries whose view is gone are removed. On load it sets the selection image and sorts the second
' column by value, newest-first order being descending.
Imports DevExpress.XtraGrid.Views.Grid

Public Class ucFilterHistory
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Event FilterSelected(ByVal sender As GridView, ByVal Filter As String)


    ''' <summary>
    ''' Despite its name, this handles DoubleClick; only the first selected node is used, and any
    ''' exception goes to the application handler.
    ''' </summary>
    Private Sub TreeList1_Click(sender As Object, e As EventArgs) Handles TreeList1.DoubleClick
        Try
            If TreeList1.Selection.Count > 0 Then
                Dim node = TreeList1.Selection(0)
                Dim view As GridView = TryCast(node.Tag, GridView)
                ' A missing or disposing view can no longer take the filter, so its node is
                ' dropped instead of raising the event.
                If view Is Nothing OrElse view.IsDisposing Then
                    TreeList1.Nodes.Remove(node)
                Else
                    RaiseEvent FilterSelected(view, node(0).ToString)
                    node.Selected = True
                End If
            End If
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub ucFilterHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '===============================================================
        'This event:  Setup images
        '===============================================================

        Dim ImageColl As New DevExpress.Utils.ImageCollection(False)
        ImageColl.AddImage(GlobalProperties.GlobalImages.GetImage16x16("filter"))
        TreeList1.SelectImageList = ImageColl
        TreeList1.Columns(1).SortMode = DevExpress.XtraGrid.ColumnSortMode.Value
        TreeList1.Columns(1).SortOrder = SortOrder.Descending
    End Sub
End Class
