' Wraps a vertical property grid whose selected object picks a PropertyGridHelpers setup by the
' object's exact type name. Under a debugger, the grid's context menu gains an item that builds
' the clicked row's dotted caption path and copies the growing list of ".Add(...)" lines to the
' clipboard.
Imports System.Text
Imports System.Windows.Forms
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Events

Imports AlreLor.WinFormsCS

Public Class ucPropertyGrid

    ''' <summary>
    ''' Created on the first data-source change that has a selected object, then reused.
    ''' </summary>
    Dim m_PropertyGridHelpers As PropertyGridHelpers = Nothing

    Public Property SelectedObject As Object
        Get
            Return grdProperties.SelectedObject
        End Get
        Set(value As Object)
            ' Assignments are ignored while the grid does not exist.
            If Not IsNothing(grdProperties) Then
                grdProperties.SelectedObject = value
            End If
        End Set
    End Property

    Private Sub grdProperties_DataSourceChanged(sender As Object, e As EventArgs) Handles grdProperties.DataSourceChanged
        If IsNothing(grdProperties) OrElse IsNothing(grdProperties.SelectedObject) Then Exit Sub

        If m_PropertyGridHelpers Is Nothing Then
            m_PropertyGridHelpers = New PropertyGridHelpers(grdProperties)
        End If

        ' Matching is on the exact full type name, so subclasses such as GridViewEx fall through
        ' to Case Else and get no setup.
        Select Case grdProperties.SelectedObject.GetType.FullName

            Case "DevExpress.XtraGrid.Views.Grid.GridView"
                m_PropertyGridHelpers.SetGridViewPropertiesObject()
                Exit Sub

            Case "DevExpress.XtraGrid.Columns.GridColumn"
                m_PropertyGridHelpers.SetGridCoulumnPropertiesObject()
                Exit Sub

            Case "DevExpress.XtraCharts.ChartControl"
                m_PropertyGridHelpers.SetChartControlPropertiesObject()
                Exit Sub

            Case "DevExpress.XtraPivotGrid.PivotGridControl"
                m_PropertyGridHelpers.SetPivotGridPropertiesObject()
                Exit Sub

            ' Select Case in Visual Basic never falls through, so this case ends without an Exit
            ' Sub.
            Case "DevExpress.XtraPivotGrid.PivotGridField"
                m_PropertyGridHelpers.SetPivotGridFieldPropertiesObject()

            Case "DevExpress.XtraTreeMap.TreeMapFlatDataAdapter"
                m_PropertyGridHelpers.SetTreeMapFlatDataAdapterPropertiesObject()
                Exit Sub

            Case Else
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Accumulates for the control's lifetime and is never cleared, so each copy holds every line
    ''' added so far.
    ''' </summary>
    Private propGridIgnoredPropertiesBuilder As New StringBuilder

    Private Sub grdProperties_PopupMenuShowing(sender As Object, e As PopupMenuShowingEventArgs) Handles grdProperties.PopupMenuShowing
        If Debugger.IsAttached Then
            Dim menu As New DevExpress.Utils.Menu.DXMenuItem("DEV ONLY: Add to ignore list", New EventHandler(AddressOf OnPropertyMenuClick))
            Dim row As Rows.BaseRow = e.Row
            ' The walk goes from the clicked row up to the root, and the stack reverses it, so a
            ' Width row under Appearance yields "Appearance.Width".
            Dim rowHierarchy As New Stack()
            While Not (row Is Nothing)
                rowHierarchy.Push(row.Properties.Caption)
                row = row.ParentRow
            End While

            Dim isFirst As Boolean = True
            Dim sb As New StringBuilder()
            While rowHierarchy.Count > 0
                If Not isFirst Then
                    sb.Append(".")
                End If
                sb.Append(rowHierarchy.Pop())
                isFirst = False
            End While

            menu.Tag = sb.ToString()

            ' The cast assumes the grid's menu is a DXSubMenuItem and throws otherwise.
            DirectCast(e.Menu, DevExpress.Utils.Menu.DXSubMenuItem).Items.Add(menu)
        End If
    End Sub

    Private Sub OnPropertyMenuClick(sender As Object, e As EventArgs)
        Dim menuItem As DevExpress.Utils.Menu.DXMenuItem = TryCast(sender, DevExpress.Utils.Menu.DXMenuItem)
        MsgBox("Add to ognore list: " & menuItem.Tag)
        ' Adds a line like .Add("Appearance.Width") and copies the whole list to the clipboard.
        propGridIgnoredPropertiesBuilder.Append(".Add(""" & menuItem.Tag & """)" & vbCrLf)
        WinHelpers.ClipboardThreadSafe.SetText(propGridIgnoredPropertiesBuilder.ToString())
    End Sub
End Class
