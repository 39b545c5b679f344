Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraRichEdit

''' <summary>
''' A notes document the user collects text and grid rows in.
''' </summary>
Public Class frmNotesWindow
    Inherits XtraForm

    Friend WithEvents RichEditControl1 As RichEditControl

    Public Sub New()
        RichEditControl1 = New RichEditControl() With {.Dock = DockStyle.Fill, .Name = "RichEditControl1"}
        Me.Controls.Add(RichEditControl1)
        Me.ClientSize = New Size(600, 400)
        Me.Text = "Notes"
    End Sub

    Public ReadOnly Property NotesText As String
        Get
            Return RichEditControl1.Text
        End Get
    End Property

    ''' <summary>
    ''' Adds a text, or the selected rows of a grid view (each cell as "Column: value"), as a new
    ''' note below the ones already there.
    ''' </summary>
    Public Sub AddNotes(content As Object)
        If content Is Nothing Then Return
        Dim sb As New System.Text.StringBuilder()
        Dim view As GridView = TryCast(content, GridView)
        If view IsNot Nothing Then
            For Each rowHandle As Integer In view.GetSelectedRows()
                For Each col As DevExpress.XtraGrid.Columns.GridColumn In view.VisibleColumns
                    Dim caption As String = If(String.IsNullOrWhiteSpace(col.Caption), col.FieldName, col.Caption)
                    sb.AppendLine(caption & ": " & view.GetRowCellDisplayText(rowHandle, col))
                Next
                sb.AppendLine("-------------------------------")
            Next
        Else
            sb.AppendLine(content.ToString())
        End If
        If RichEditControl1.Document.Length > 0 Then RichEditControl1.Document.AppendText(vbCrLf)
        RichEditControl1.Document.AppendText(sb.ToString())
        RichEditControl1.ScrollToCaret()
    End Sub
End Class
