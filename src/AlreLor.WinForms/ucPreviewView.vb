' Previews either arbitrary content as text or the selected rows of a grid view as HTML tables.
' For grids, the last previewed view and its selected row handles are cached. When a selection
' grows, only the newly added rows are appended. A different view or a selection that lost rows
' clears the preview and redraws it. At most 15 rows are rendered per call, and the grid and
' editor stay in update mode while rendering.
Imports AlreLor.Utilities
Imports AlreLor.TextUtils
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base

Public Class ucPreviewView

    Private m_cachedSelection() As Integer = {}
    Private m_cachedGridView As GridView

    Public Sub SetPreviewContent(content As Object)

        ' A visible control is never skipped; otherwise the parent's visibility decides. With no
        ' parent the nullable result is Nothing, which the If below treats as not hidden.
        Dim tooHidden = Not If(Me.Visible = True, True, Parent?.Visible)

        If tooHidden Then
            Return
        End If

        If TypeOf content Is GridView Then
            PreviewSelectedGridViewRowsInternal(content)
            Return
        End If

        ' Non-grid content drops the cached view, so the next grid preview counts as a new view
        ' and clears first.
        m_cachedGridView = Nothing
        ClearText()
        AppendHtmlLine(content.ToString)

    End Sub


    Private Sub ucGridDataPreview_Load(sender As Object, e As EventArgs) Handles Me.Load
        RichEditCtl.Views.SimpleView.WordWrap = True
        Me.EnableSyntaxHyghlighter = False
        Me.ScrollToCarretOnAppend = False
        Me.MaskSensitiveInformation = False
    End Sub


    Private Sub PreviewSelectedGridViewRowsInternal(gridview As DevExpress.XtraGrid.Views.Grid.GridView)

        Try
            gridview.BeginUpdate()
            gridview.BeginSelection()
            gridview.BeginSort()
            gridview.BeginDataUpdate()

            ExtensionsUI.CallOnUIThread(RichEditCtl, Sub()
                                                         RichEditCtl.BeginUpdate()
                                                     End Sub)

            ' Returning here still runs Finally, which ends every Begin call made above.
            If gridview.SelectedRowsCount <= 0 Then Return

            Dim tmpSelectedHandles() As Integer = gridview.GetSelectedRows

            Dim handlesToIterate As IEnumerable(Of Integer)
            If m_cachedSelection Is Nothing Then
                handlesToIterate = tmpSelectedHandles
            ElseIf gridview IsNot m_cachedGridView Then
                ClearText()
                handlesToIterate = tmpSelectedHandles.Take(15)
            Else
                ' The selection counts as unchanged when the lengths are equal and every current
                ' handle is in the cache. For example, cached {1,2} and current {2,1} returns
                ' without redrawing.
                Dim dimensionsSame As Boolean? = tmpSelectedHandles.Length = m_cachedSelection?.Length
                Dim isSame As Boolean? = If(Not dimensionsSame, False, If(tmpSelectedHandles.Intersect(m_cachedSelection).Count = tmpSelectedHandles.Length, dimensionsSame, False))

                If isSame Then
                    Return
                ElseIf Not m_cachedSelection.Except(tmpSelectedHandles).Any Then
                    handlesToIterate = (tmpSelectedHandles.Except(m_cachedSelection)).Take(15)

                Else
                    ClearText()

                    handlesToIterate = tmpSelectedHandles.Take(15)

                End If

            End If


            m_cachedSelection = tmpSelectedHandles
            m_cachedGridView = gridview

            Dim skipped = 0
            For Each rowHandle As Integer In handlesToIterate
                AppendHtmlLine(PreviewWindowHelpers.DumpGridViewRowToHTML(gridview, rowHandle))
                skipped = skipped + 1
            Next

            ' A count of 15 means the Take limit may have dropped rows, so a note is appended.
            If skipped >= 15 Then
                AppendDebugLine("Max. 15 records can be previewed in one selection (you can add more later)")
            End If

        Catch ex As Exception
            ' Errors are reported only while a debugger is attached; otherwise they are swallowed.
            If Debugger.IsAttached Then
                GlobalProperties.ExceptionHandler.HandleDebugException(ex)
            End If
        Finally
            gridview.EndUpdate()
            gridview.EndSelection()
            gridview.EndSort()
            gridview.EndDataUpdate()

            ExtensionsUI.CallOnUIThread(RichEditCtl, Sub()
                                                         RichEditCtl.EndUpdate()
                                                     End Sub)

            RichEditCtl.UseWaitCursor = False

        End Try

    End Sub

End Class
