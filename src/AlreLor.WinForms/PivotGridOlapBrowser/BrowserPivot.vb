Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraLayout
Imports DevExpress.XtraPivotGrid

Namespace PivotGridOlapBrowser

    ''' <summary>
    ''' A pivot browser: the pivot grid over the data source, a field list (double-click a field
    ''' to move it to the next area: rows, columns, data, filter) and a chart of the pivot's
    ''' cells, each in a layout group that can be collapsed.
    ''' </summary>
    Public Class BrowserPivot
        Inherits XtraUserControl

        Friend WithEvents LayoutControl1 As LayoutControl
        Friend WithEvents pivotGrid As PivotGridControl
        Friend WithEvents lstFields As ListBox
        Friend WithEvents PivotChartControl1 As PivotChartControl
        Friend grpFields As LayoutControlGroup
        Friend grpPivot As LayoutControlGroup
        Friend grpPivotChar As LayoutControlGroup

        Public Sub New()
            LayoutControl1 = New LayoutControl() With {.Dock = DockStyle.Fill, .Name = "LayoutControl1"}
            pivotGrid = New PivotGridControl() With {.Name = "pivotGrid"}
            lstFields = New ListBox() With {.Name = "lstFields", .IntegralHeight = False}
            PivotChartControl1 = New PivotChartControl() With {.Name = "PivotChartControl1"}
            grpFields = LayoutControl1.AddGroup("Fields")
            grpFields.AddItem("", lstFields)
            grpPivot = LayoutControl1.AddGroup("Pivot")
            grpPivot.AddItem("", pivotGrid)
            grpPivotChar = LayoutControl1.AddGroup("Chart")
            grpPivotChar.AddItem("", PivotChartControl1)
            Me.Controls.Add(LayoutControl1)
            Me.Size = New Size(800, 600)
            PivotChartControl1.PivotGrid = pivotGrid
        End Sub

        Public Property DataSource As Object
            Get
                Return pivotGrid.DataSource
            End Get
            Set(value As Object)
                pivotGrid.DataSource = value
                If value IsNot Nothing AndAlso pivotGrid.Fields.Count = 0 Then pivotGrid.RetrieveFields()
                FillFieldList()
                PivotChartControl1.RefreshChart()
            End Set
        End Property

        ''' <summary>
        ''' The field list on the left, the pivot filling the rest and the chart below; a collapsed
        ''' group gives its room to the pivot.
        ''' </summary>
        Private Sub LayoutControl1_Layout(sender As Object, e As LayoutEventArgs) Handles LayoutControl1.Layout
            If grpPivotChar Is Nothing Then Return ' still being built
            Dim w As Integer = LayoutControl1.ClientSize.Width, h As Integer = LayoutControl1.ClientSize.Height
            Dim fieldsWidth As Integer = If(grpFields.Expanded, Math.Min(180, w \ 3), 0)
            Dim chartHeight As Integer = If(grpPivotChar.Expanded, h * 2 \ 5, 0)
            lstFields.Size = New Size(fieldsWidth, h - chartHeight)
            pivotGrid.Size = New Size(w - fieldsWidth, h - chartHeight)
            PivotChartControl1.Size = New Size(w, chartHeight)
        End Sub

        Private Sub FillFieldList()
            lstFields.Items.Clear()
            For Each f As PivotGridField In pivotGrid.Fields
                lstFields.Items.Add(f)
            Next
        End Sub

        Private Sub lstFields_DoubleClick(sender As Object, e As EventArgs) Handles lstFields.DoubleClick
            Dim f = TryCast(lstFields.SelectedItem, PivotGridField)
            If f Is Nothing Then Return
            Select Case f.Area
                Case PivotArea.RowArea
                    f.Area = PivotArea.ColumnArea
                Case PivotArea.ColumnArea
                    f.Area = PivotArea.DataArea
                Case PivotArea.DataArea
                    f.Area = PivotArea.FilterArea
                Case Else
                    f.Area = PivotArea.RowArea
            End Select
            f.Visible = True
            pivotGrid.RefreshData()
            PivotChartControl1.RefreshChart()
        End Sub

        ''' <summary>
        ''' Back to the default fields of the data source.
        ''' </summary>
        Public Sub ClearLayout()
            pivotGrid.Fields.Clear()
            pivotGrid.RetrieveFields()
            FillFieldList()
            pivotGrid.RefreshData()
            PivotChartControl1.RefreshChart()
        End Sub

        ''' <summary>
        ''' Copies all cells of the pivot, with the field values, to the clipboard.
        ''' </summary>
        Public Sub CopyToClipboard()
            Dim oldValue As Boolean = pivotGrid.OptionsBehavior.CopyToClipboardWithFieldValues
            Try
                pivotGrid.OptionsBehavior.CopyToClipboardWithFieldValues = True
                pivotGrid.Cells.Selection = New Rectangle(0, 0, pivotGrid.Cells.ColumnCount, pivotGrid.Cells.RowCount)
                pivotGrid.Cells.CopySelectionToClipboard()
            Finally
                pivotGrid.OptionsBehavior.CopyToClipboardWithFieldValues = oldValue
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' A chart of the pivot grid's cells, saved as an image or copied to the clipboard.
    ''' </summary>
    Public Class PivotChartControl
        Inherits XtraUserControl

        Friend WithEvents ChartControl1 As ChartControl
        Private m_PivotGrid As PivotGridControl

        Public Sub New()
            ChartControl1 = New ChartControl() With {.Dock = DockStyle.Fill, .Name = "ChartControl1"}
            Me.Controls.Add(ChartControl1)
        End Sub

        Public Property PivotGrid As PivotGridControl
            Get
                Return m_PivotGrid
            End Get
            Set(value As PivotGridControl)
                m_PivotGrid = value
                RefreshChart()
            End Set
        End Property

        Public Sub RefreshChart()
            ChartControl1.DataSource = m_PivotGrid
            ChartControl1.RefreshData()
        End Sub

        ''' <summary>
        ''' Saves the chart as an image (png, jpg, bmp or gif by extension); with no file name the
        ''' user picks one.
        ''' </summary>
        Public Sub SaveChart(fname As String)
            If String.IsNullOrEmpty(fname) Then
                fname = GlobalProperties.CommonFileDialogs.ShowSaveFile("Chart.png", "PNG image (*.png)|*.png|JPEG image (*.jpg)|*.jpg|Bitmap (*.bmp)|*.bmp|GIF image (*.gif)|*.gif", Nothing, 0)
                If String.IsNullOrEmpty(fname) Then Return
            End If
            Dim format As Imaging.ImageFormat = Imaging.ImageFormat.Png
            Select Case IO.Path.GetExtension(fname).ToLowerInvariant()
                Case ".jpg", ".jpeg"
                    format = Imaging.ImageFormat.Jpeg
                Case ".bmp"
                    format = Imaging.ImageFormat.Bmp
                Case ".gif"
                    format = Imaging.ImageFormat.Gif
            End Select
            ChartControl1.ExportToImage(fname, format)
            HelpersUI.ReportFileSaved(fname)
        End Sub

        Public Sub CopyChartToClipboard()
            Using bmp As New Bitmap(Math.Max(1, ChartControl1.Width), Math.Max(1, ChartControl1.Height))
                ChartControl1.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
                Clipboard.SetImage(bmp)
            End Using
        End Sub
    End Class

End Namespace
