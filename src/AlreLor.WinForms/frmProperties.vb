' Hosts a property grid for one object above an OK/Cancel strip, and SelectedObject passes
' straight through to the embedded grid. ShowCancelButton decides whether Cancel and the Escape
' key are available. The constructor turns it off, so by default only OK, which is also bound to
' Enter, closes the window with a result.
Imports DevExpress.XtraEditors

''' <summary>
''' A window with the property grid of one object. With ShowCancelButton it is a dialog whose OK
''' keeps the edited object.
''' </summary>
Public Class frmProperties
    Inherits XtraForm

    Friend WithEvents UcPropertyGrid1 As ucPropertyGrid
    Friend WithEvents btnOk As SimpleButton
    Friend WithEvents btnCancel As SimpleButton
    Private ReadOnly pnlButtons As Panel

    Public Sub New()
        UcPropertyGrid1 = New ucPropertyGrid() With {.Dock = DockStyle.Fill}
        pnlButtons = New Panel() With {.Dock = DockStyle.Bottom, .Height = 36}
        btnOk = New SimpleButton() With {.Text = "OK", .DialogResult = DialogResult.OK, .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Top}
        btnCancel = New SimpleButton() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Top}
        pnlButtons.Controls.AddRange({btnOk, btnCancel})
        Me.ClientSize = New Size(420, 560)
        ' With the default panel width of 200, the buttons sit at 38 and 119 and stay
        ' right-aligned as the docked panel widens.
        btnOk.Location = New Point(pnlButtons.Width - 162, 6)
        btnCancel.Location = New Point(pnlButtons.Width - 81, 6)
        Me.Controls.Add(UcPropertyGrid1)
        Me.Controls.Add(pnlButtons)
        Me.AcceptButton = btnOk
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "Properties"
        ShowCancelButton = False
    End Sub

    Public Property Caption As String
        Get
            Return Me.Text
        End Get
        Set(value As String)
            Me.Text = value
        End Set
    End Property

    Public Property SelectedObject As Object
        Get
            Return UcPropertyGrid1.SelectedObject
        End Get
        Set(value As Object)
            UcPropertyGrid1.SelectedObject = value
        End Set
    End Property

    Public Property ShowCancelButton As Boolean
        Get
            Return btnCancel.Visible
        End Get
        Set(value As Boolean)
            btnCancel.Visible = value
            ' Clearing CancelButton while the button is hidden stops Escape from closing the
            ' window with Cancel.
            Me.CancelButton = If(value, btnCancel, Nothing)
        End Set
    End Property
End Class
