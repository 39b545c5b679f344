' Extends the dashboard viewer control so the application can feed it in-memory data, store its
' layout as a Base64 string, edit it in a designer form, and export or copy what it shows. Data
' enters through SetDataSet. It stores the object in m_DataSet, maps tables onto sources named
' DataSource1, DataSource2 and so on, reloads, and then prunes item fields the new data cannot
' resolve. m_DataSet is shared with the DataLoading handler and the Dashboard setter, so a layout
' swapped in later gets the same rows again. GetImage, PDF export and ExportImage render through a
' temporary viewer sized 1440 by 900. The clipboard and file exports stop with a warning when the
' product is not registered.
Imports System.IO
Imports System.Text
Imports CommonServiceProviders
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports DevExpress.XtraGrid.Views.Grid
Imports EventLogObserverCommon
Imports AlreLor.WinForms.XtraDataSources
Imports AlreLor.WinForms.XtraGridHelpers
Imports AlreLor.Utilities

Public Class DashboardViewerEx

    ''' <summary>
    ''' Both constructors start with no file and no data attached and put object data sources into
    ''' the library's LoadSafely mode, which leaves SetDataSet and the DataLoading handler to supply
    ''' rows.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        OpenedFile = Nothing
        m_DataSet = Nothing

        MyBase.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadSafely

    End Sub
    Public Sub New(container As System.ComponentModel.IContainer)
        MyBase.New(container)
        OpenedFile = Nothing
        m_DataSet = Nothing
        MyBase.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadSafely
    End Sub
    ' Override the Dashboard property to lazy initialize it. 
    Public Overloads Property Dashboard As DevExpress.DashboardCommon.Dashboard
        Get
            ' Lazy creation means callers such as SetDataSet and the exports can use Dashboard
            ' without a null check; the auto-created dashboard has its title hidden.
            If (MyBase.Dashboard Is Nothing) Then
                Dim m_newDashboard As DevExpress.DashboardCommon.Dashboard = New DevExpress.DashboardCommon.Dashboard()
                m_newDashboard.Title.Visible = False
                MyBase.Dashboard = m_newDashboard
            End If
            Return MyBase.Dashboard
        End Get
        Set(ByVal value As DevExpress.DashboardCommon.Dashboard)
            ' Assigning the same instance is a no-op; otherwise the current dashboard is disposed
            ' before the new one takes its place, so a caller must not keep using the old instance
            ' afterwards.
            If value IsNot Me.Dashboard Then
                Me.DisposeDashboard()
                MyBase.Dashboard = value
                ' A layout reopened after Edit in Designer names its sources as SetDataSet did (DataSource1...), not ExcelData: give them the rows again.
                If m_DataSet IsNot Nothing Then SetDataSet(m_DataSet)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passed into the designer form by RunDesigner and replaced from it when the designer reports
    ''' a change.
    ''' </summary>
    Public Property OpenedFile As EventLogObserverCommon.EventLogObserverFile

    ''' <summary>
    ''' Last object given to SetDataSet (DataSet, DataTable or anything else); it is Nothing until
    ''' SetDataSet runs, and the DataLoading handler then hands out Nothing.
    ''' </summary>
    Dim m_DataSet As Object

    ''' <summary>
    ''' Serves only sources named ExcelData; sources with any other name are left for the library to
    ''' fill or are populated directly by SetDataSet.
    ''' </summary>
    Private Sub DashboardViewer1_DataLoading(sender As Object, e As DevExpress.DashboardCommon.DataLoadingEventArgs) Handles Me.DataLoading
        If e.DataSourceName = "ExcelData" Then
            ' Load data for the data source with the ExcelData name.
            e.Data = m_DataSet
        End If
    End Sub

    ''' <summary>
    ''' Binds the given data to the dashboard and prunes fields it can no longer resolve. Names
    ''' follow position, so data passed again later replaces the rows of existing sources rather
    ''' than adding new ones. Example: a DataSet with tables "Events" and an unnamed one gives
    ''' DataSource1 named Events and DataSource2 named DataSource2.
    ''' </summary>
    Public Sub SetDataSet(datasource As Object)
        m_DataSet = datasource
        Dim dataSourceName As String = "DataSource1"
        ' A DataSet yields one source per table, numbered from 1 in table order; if a later
        ' DataSet has fewer tables, higher-numbered sources from earlier calls are left in place.
        If TypeOf m_DataSet Is DataSet Then
            Dim DataSet As DataSet = CType(m_DataSet, DataSet)
            Dim iTable As Integer = 1
            For Each Table As DataTable In DataSet.Tables
                dataSourceName = String.Format("DataSource{0}", iTable)
                ' ComponentName is the lookup key, while Name is only the caption, taken from the
                ' table name when it has one.
                If Dashboard.DataSources.Item(dataSourceName) Is Nothing Then
                    Dim oDs As New DevExpress.DashboardCommon.DataSource(Table)
                    oDs.ComponentName = dataSourceName
                    If String.IsNullOrEmpty(Table.TableName) Then
                        oDs.Name = dataSourceName
                    Else
                        oDs.Name = Table.TableName
                    End If
                    Dashboard.DataSources.Add(oDs)
                Else
                    Dashboard.DataSources.Item(dataSourceName).Data = Table
                    If String.IsNullOrEmpty(Table.TableName) Then
                        Dashboard.DataSources.Item(dataSourceName).Name = dataSourceName
                    Else
                        Dashboard.DataSources.Item(dataSourceName).Name = Table.TableName
                    End If
                End If
                iTable += 1
            Next
        ElseIf TypeOf (m_DataSet) Is DataTable Then
            Dim iDataSource As Integer = 1
            Dim table As DataTable = CType(m_DataSet, DataTable)
            dataSourceName = String.Format("DataSource{0}", iDataSource)
            If Dashboard.DataSources.Item(dataSourceName) Is Nothing Then
                Dim oDs As New DevExpress.DashboardCommon.DataSource(table)
                oDs.ComponentName = dataSourceName
                If String.IsNullOrEmpty(table.TableName) Then
                    oDs.Name = dataSourceName
                Else
                    oDs.Name = table.TableName
                End If
                Dashboard.DataSources.Add(oDs)
            Else
                Dashboard.DataSources.Item(dataSourceName).Data = table
                If String.IsNullOrEmpty(table.TableName) Then
                    Dashboard.DataSources.Item(dataSourceName).Name = dataSourceName
                Else
                    Dashboard.DataSources.Item(dataSourceName).Name = table.TableName
                End If
            End If
            iDataSource += 1
        Else
            ' Any other object, including Nothing, is bound as-is to DataSource1, whose Name and
            ' ComponentName are both DataSource1.
            If Dashboard.DataSources.Item(dataSourceName) Is Nothing Then
                Dim oDs As New DevExpress.DashboardCommon.DataSource(m_DataSet)
                oDs.Name = dataSourceName
                oDs.ComponentName = dataSourceName
                Dashboard.DataSources.Add(oDs)
                oDs.Data = m_DataSet
            Else
                Dashboard.DataSources.Item(dataSourceName).Data = m_DataSet
            End If
        End If
        ' Reload so items see the new rows before the field check below asks each source for
        ' member types.
        If Dashboard?.DataSources IsNot Nothing Then
            Me.ReloadData()
        End If
        ' it's vital that we remove dashboard items that depend on data fields that do not exist
        ' otherwise the dashboard is in a perpetual error state

        ' strategy is to try and catch but this can be called rarely before dashboard is setup
        ' at which point the dataMember = Nothing

        Try
            ' the key concept is to be as inclusive as possible, and only remove those item we are
            ' sure are inadequate. So if don't field GetFieldSourceType returns nothing then we remove
            For Each dashboardItem As DashboardItem In Dashboard.Items
                ' One branch of this chain handles grids, filter elements, pivots, treemaps or
                ' geo-point maps; the later If blocks run on their own, so one item can also be
                ' pruned as a data item, a series item and a chart.
                If TypeOf dashboardItem Is GridDashboardItem Then
                    ' remove filters and columns that cause problems
                    Dim GridDashboardItem As GridDashboardItem = dashboardItem
                    ' Missing columns are collected first and removed afterwards, because removing
                    ' from Columns while enumerating it would break the loop.
                    Dim columnsThatDontExist As New List(Of GridColumnBase)
                    For Each column As GridColumnBase In GridDashboardItem.Columns
                        Dim dimensionColumn As GridDimensionColumn = TryCast(column, GridDimensionColumn)
                        If dimensionColumn Is Nothing Then Continue For
                        Try
                            ' A column counts as missing when its member has no type in the item's
                            ' source or the lookup throws, for example when the item has no source
                            ' yet.
                            If GridDashboardItem.DataSource.GetFieldSourceType(dimensionColumn.Dimension.DataMember, GridDashboardItem.DataMember) Is Nothing Then
                                columnsThatDontExist.Add(column)
                            End If
                        Catch ex As Exception
                            columnsThatDontExist.Add(column)
                        End Try
                    Next
                    ' Only dimension columns are checked; measure and other column kinds were
                    ' skipped above and stay.
                    For Each missingColumn As GridColumnBase In columnsThatDontExist
                        GridDashboardItem.Columns.Remove(missingColumn)
                    Next
                ElseIf TypeOf dashboardItem Is FilterElementDashboardItem Then
                    ' remove filters and columns that cause problems
                    Dim CheckGridDashboardItem As FilterElementDashboardItem = dashboardItem
                    Dim filterDimensionThatDontExist As New List(Of Dimension)
                    ' Filter elements lose only the filter dimensions whose members cannot be
                    ' resolved.
                    For Each column As Dimension In CheckGridDashboardItem.FilterDimensions
                        Try
                            If CheckGridDashboardItem.DataSource.GetFieldSourceType(column.DataMember, CheckGridDashboardItem.DataMember) Is Nothing Then
                                filterDimensionThatDontExist.Add(column)
                            End If
                        Catch ex As Exception
                            filterDimensionThatDontExist.Add(column)
                        End Try
                    Next
                    For Each missingColumn As Dimension In filterDimensionThatDontExist
                        CheckGridDashboardItem.FilterDimensions.Remove(missingColumn)
                    Next
                ElseIf TypeOf dashboardItem Is PivotDashboardItem Then
                    ' remove filters and columns that cause problems
                    Dim PivotDashboardItem As PivotDashboardItem = dashboardItem
                    Dim filterDimensionThatDontExist As New List(Of Dimension)
                    ' For pivots only the column dimensions are checked here; their rows and
                    ' values are not.
                    For Each column As Dimension In PivotDashboardItem.Columns
                        Try
                            If PivotDashboardItem.DataSource.GetFieldSourceType(column.DataMember, PivotDashboardItem.DataMember) Is Nothing Then
                                filterDimensionThatDontExist.Add(column)
                            End If
                        Catch ex As Exception
                            filterDimensionThatDontExist.Add(column)
                        End Try
                    Next
                    For Each missingColumn As Dimension In filterDimensionThatDontExist
                        PivotDashboardItem.Columns.Remove(missingColumn)
                    Next
                ElseIf TypeOf dashboardItem Is TreemapDashboardItem Then
                    ' remove filters and columns that cause problems
                    Dim PivotDashboardItem As TreemapDashboardItem = dashboardItem
                    Dim filterDimensionThatDontExist As New List(Of Dimension)
                    ' Treemap arguments are checked; a treemap can be pruned again below if it is
                    ' also a data item.
                    For Each column As Dimension In PivotDashboardItem.Arguments
                        Try
                            If PivotDashboardItem.DataSource.GetFieldSourceType(column.DataMember, PivotDashboardItem.DataMember) Is Nothing Then
                                filterDimensionThatDontExist.Add(column)
                            End If
                        Catch ex As Exception
                            filterDimensionThatDontExist.Add(column)
                        End Try
                    Next
                    For Each missingColumn As Dimension In filterDimensionThatDontExist
                        PivotDashboardItem.Arguments.Remove(missingColumn)
                    Next
                ElseIf TypeOf dashboardItem Is GeoPointMapDashboardItemBase Then
                    ' remove filters and columns that cause problems
                    Dim PivotDashboardItem As GeoPointMapDashboardItemBase = dashboardItem
                    Dim filterDimensionThatDontExist As New List(Of Dimension)
                    ' Geo-point maps are checked through their tooltip dimensions only.
                    For Each column As Dimension In PivotDashboardItem.TooltipDimensions
                        Try
                            If PivotDashboardItem.DataSource.GetFieldSourceType(column.DataMember, PivotDashboardItem.DataMember) Is Nothing Then
                                filterDimensionThatDontExist.Add(column)
                            End If
                        Catch ex As Exception
                            filterDimensionThatDontExist.Add(column)
                        End Try
                    Next
                    For Each missingColumn As Dimension In filterDimensionThatDontExist
                        PivotDashboardItem.TooltipDimensions.Remove(missingColumn)
                    Next
                End If

                ' Every data item also has its hidden dimensions checked, whichever branch above
                ' matched.
                If TypeOf dashboardItem Is DataDashboardItem Then
                    ' remove dimensions that cause problems
                    Dim PivotDashboardItem As DataDashboardItem = dashboardItem
                    Dim filterDimensionThatDontExist As New List(Of Dimension)
                    For Each dataDimension As Dimension In PivotDashboardItem.HiddenDimensions
                        Try
                            If PivotDashboardItem.DataSource.GetFieldSourceType(dataDimension.DataMember, PivotDashboardItem.DataMember) Is Nothing Then
                                filterDimensionThatDontExist.Add(dataDimension)
                            End If
                        Catch ex As Exception
                            filterDimensionThatDontExist.Add(dataDimension)
                        End Try
                    Next
                    For Each missingColumn As Dimension In filterDimensionThatDontExist
                        PivotDashboardItem.HiddenDimensions.Remove(missingColumn)
                    Next
                End If
                ' Series items get their series dimensions pruned, then charts have their
                ' arguments checked in the next block.
                If TypeOf dashboardItem Is SeriesDashboardItem Then
                    ' remove filters and columns that cause problems
                    Dim PivotDashboardItem As SeriesDashboardItem = dashboardItem
                    Dim filterDimensionThatDontExist As New List(Of Dimension)
                    For Each column As Dimension In PivotDashboardItem.SeriesDimensions
                        Try
                            If PivotDashboardItem.DataSource.GetFieldSourceType(column.DataMember, PivotDashboardItem.DataMember) Is Nothing Then
                                filterDimensionThatDontExist.Add(column)
                            End If
                        Catch ex As Exception
                            filterDimensionThatDontExist.Add(column)
                        End Try
                    Next
                    For Each missingColumn As Dimension In filterDimensionThatDontExist
                        PivotDashboardItem.SeriesDimensions.Remove(missingColumn)
                    Next
                End If
                If TypeOf dashboardItem Is ChartDashboardItemBase Then
                    ' remove filters and columns that cause problems
                    Dim PivotDashboardItem As ChartDashboardItemBase = dashboardItem
                    Dim filterDimensionThatDontExist As New List(Of Dimension)
                    For Each column As Dimension In PivotDashboardItem.Arguments
                        Try
                            If PivotDashboardItem.DataSource.GetFieldSourceType(column.DataMember, PivotDashboardItem.DataMember) Is Nothing Then
                                filterDimensionThatDontExist.Add(column)
                            End If
                        Catch ex As Exception
                            filterDimensionThatDontExist.Add(column)
                        End Try
                    Next
                    For Each missingColumn As Dimension In filterDimensionThatDontExist
                        PivotDashboardItem.Arguments.Remove(missingColumn)
                    Next
                End If
            Next
        Catch ex As Exception
            ' An error anywhere in the pruning stops the loop for the remaining items; it is
            ' reported only under a debugger and otherwise dropped silently.
            If Debugger.IsAttached Then
                ' only do this in debug so we can see what happens
                ExceptionHandler.HandleAppException(ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Saves the layout XML to memory and returns it as Base64, the form SetLayoutString takes
    ''' back; data rows are not part of it.
    ''' </summary>
    Public Function GetLayoutString() As String
        Dim s As String = ""
        Using stream As System.IO.MemoryStream = New System.IO.MemoryStream()
            Dashboard.SaveToXml(stream)
            Dim outBytes = stream.ToArray()
            Dim outString = Convert.ToBase64String(outBytes)
            s = outString
        End Using
        Return s
    End Function

    ''' <summary>
    ''' Null or empty input leaves the current layout unchanged; bad Base64 or XML is shown to the
    ''' user in a message box instead of being thrown.
    ''' </summary>
    Public Sub SetLayoutString(layoutData As String)
        Try
            If layoutData Is Nothing OrElse layoutData = "" Then
                Return
            End If
            Dim oldBytes As Byte() = Convert.FromBase64String(layoutData)
            Dim oldString As String = System.Text.Encoding.UTF8.GetString(oldBytes)
            oldBytes = System.Text.Encoding.UTF8.GetBytes(oldString)
            Using stream As System.IO.MemoryStream = New System.IO.MemoryStream(oldBytes)
                ' Loads into the existing Dashboard instance, created lazily if needed, so the
                ' setter's dispose and data re-apply do not run here.
                Dashboard.LoadFromXml(stream)
                stream.Seek(0, System.IO.SeekOrigin.Begin)
            End Using
            Me.Refresh()
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' The designer edits a copy, so cancelling leaves this viewer untouched. True means the
    ''' designer reported a change, and OpenedFile has been taken back from it. The copy is disposed
    ''' on every path, so reading any result from it must happen inside the Using block.
    ''' </summary>
    Public Function RunDesigner() As Boolean
        ' Run the dashboard designer.
        Using copy As DevExpress.DashboardCommon.Dashboard = CreateCopy(Dashboard)
            Using frmDesigner = New frmDashboardEdit(copy)
                frmDesigner.OpendedFile = OpenedFile
                frmDesigner.WindowState = FormWindowState.Maximized
                frmDesigner.ShowDialog()
                If frmDesigner.DashboardModified Then
                    OpenedFile = frmDesigner.OpendedFile
                    Return True
                End If
            End Using
            Return False
        End Using
    End Function
    ''' <summary>
    ''' The XML round trip copies layout and source definitions but not object data, so the loop
    ''' reassigns each object source's DataSource by index. This relies on the copy listing its
    ''' sources in the same order as the original.
    ''' </summary>
    Private Shared Function CreateCopy(ByVal dashboard As DevExpress.DashboardCommon.Dashboard) As DevExpress.DashboardCommon.Dashboard
        Using stream As Stream = New MemoryStream()
            dashboard.SaveToXml(stream)
            stream.Seek(0, SeekOrigin.Begin)
            Dim copy As DevExpress.DashboardCommon.Dashboard = New DevExpress.DashboardCommon.Dashboard()
            copy.LoadFromXml(stream)

            For i As Integer = 0 To dashboard.DataSources.Count - 1
                Dim objectDataSource As DevExpress.DashboardCommon.IDashboardDataSource = dashboard.DataSources(i)
                If (TypeOf objectDataSource Is DevExpress.DashboardCommon.DashboardObjectDataSource) Then CType(copy.DataSources(i), DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource = CType(objectDataSource, DevExpress.DashboardCommon.DashboardObjectDataSource).DataSource
            Next

            Return copy
        End Using
    End Function

    ''' <summary>
    ''' Disposes the current base dashboard; failures are rethrown only under a debugger, otherwise
    ''' ignored so the setter can go on.
    ''' </summary>
    Private Sub DisposeDashboard()
        Try
            Dim oldDashboard As DevExpress.DashboardCommon.Dashboard = MyBase.Dashboard
            If oldDashboard IsNot Nothing Then
                oldDashboard.Dispose()
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Renders the control as it currently looks into one PNG in memory; rewinding is needed so the
    ''' Bitmap reads the image from its first byte.
    ''' </summary>
    Public Sub CopyDashboardToClipboard()
        If Not CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct Then
            CommonServiceProviders.MessageBox.ShowWarning("The operation Is Not allowed In trial version. For more information regarding how To order, please check our ordering page Or Help About dialog box.", "")
            Return
        End If
        Using stream As System.IO.MemoryStream = New System.IO.MemoryStream()
            Dim options As DevExpress.XtraPrinting.ImageExportOptions = New DevExpress.XtraPrinting.ImageExportOptions(System.Drawing.Imaging.ImageFormat.Png)
            options.ExportMode = DevExpress.XtraPrinting.ImageExportMode.SingleFile
            Me.ExportToImage(stream, options)
            stream.Seek(0, System.IO.SeekOrigin.Begin)
            Clipboard.SetImage(New System.Drawing.Bitmap(stream))
        End Using
    End Sub

    ''' <summary>
    ''' Uses a temporary viewer at a fixed 1440 by 900 so the image does not depend on the on-screen
    ''' size; the returned metafile is owned by the caller, and the temporary viewer is disposed on
    ''' return.
    ''' </summary>
    Public Function GetImage() As Image

        Using Viewer As New DevExpress.DashboardWin.DashboardViewer()
            Viewer.Dashboard = Dashboard
            Viewer.Size = New Size(1440, 900)

            Using stream As System.IO.MemoryStream = New System.IO.MemoryStream()
                Dim options As DevExpress.XtraPrinting.ImageExportOptions = New DevExpress.XtraPrinting.ImageExportOptions(System.Drawing.Imaging.ImageFormat.Emf)
                options.ExportMode = DevExpress.XtraPrinting.ImageExportMode.SingleFile

                Viewer.ExportToImage(stream, options)
                stream.Seek(0, System.IO.SeekOrigin.Begin)
                ' The Metafile is built while the stream is still open, as the Using blocks close
                ' it as soon as the function returns.
                Return New System.Drawing.Imaging.Metafile(stream)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Opens the library's ribbon print preview for the dashboard as shown.
    ''' </summary>
    Public Sub PrintPreview()
        Me.ShowRibbonPrintPreview()

    End Sub
    ''' <summary>
    ''' The file dialog only appears when asked for and the process is interactive; cancelling it
    ''' returns before any license check or export. Without the dialog, fname is used as given.
    ''' </summary>
    Public Sub ExportDocument(Optional fname As String = "", Optional bShowFileDialog As Boolean = False)

        If bShowFileDialog AndAlso Environment.UserInteractive Then
            Dim ext As String = ""
            Dim filter As String = ""
            ext = "*.pdf"
            filter = "Portable Document Format (*.pdf) Then|*.pdf|Jpeg Image (*.jpg)|*.jpg|All files (*.*)|*.*"
            Dim saveFileDialog = New System.Windows.Forms.SaveFileDialog

            saveFileDialog.FileName = fname
            saveFileDialog.DefaultExt = ext
            saveFileDialog.AddExtension = True
            saveFileDialog.Filter = filter
            If saveFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                fname = saveFileDialog.FileName
            Else
                Return
            End If
        End If
        ' The license check comes after the dialog, so an unregistered user picks a file name
        ' first and then gets the warning.
        If Not CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct Then
            CommonServiceProviders.MessageBox.ShowWarning("The operation Is Not allowed In trial version. For more information regarding how To order, please check our ordering page Or Help About dialog box.", "")
            Return
        End If
        GlobalAppProperties.MyAppForms.StatusBarText = "Saving results file " & fname


        ' The extension test ignores case: "Report.JPG" becomes an image export of this control,
        ' while any other ending, such as ".png", becomes a PDF.
        If fname.ToLower().EndsWith(".jpg") Then
            MyBase.ExportToImage(fname)
        Else
            ' The PDF title is the bare file name, and the document is rendered through a
            ' temporary 1440 by 900 viewer sharing this Dashboard instance.
            Dim options = New DevExpress.XtraPrinting.PdfExportOptions()
            options.DocumentOptions.Title = System.IO.Path.GetFileName(fname)
            options.DocumentOptions.Author = "Event Log Observer - " & GlobalAppProperties.MarketingHelpers.GetUrl(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.BUY_CONSULTING)
            options.DocumentOptions.Application = "Event Log Observer"
            options.ConvertImagesToJpeg = False
            Using Viewer As New DevExpress.DashboardWin.DashboardViewer()
                Viewer.Dashboard = Dashboard
                Viewer.Size = New Size(1440, 900)
                Viewer.ExportToPdf(fname, options)
            End Using
        End If
        Helpers.ReportFileSavedSucesffuliy(fname)
    End Sub
    ''' <summary>
    ''' Same dialog and license order as ExportDocument; the dialog starts in the user's Pictures
    ''' folder and offers JPEG, WMF and EMF.
    ''' </summary>
    Public Sub ExportImage(Optional fname As String = "", Optional bShowFileDialog As Boolean = False)
        If bShowFileDialog AndAlso Environment.UserInteractive Then
            Dim dialog As New System.Windows.Forms.SaveFileDialog
            dialog.FileName = fname
            dialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
            dialog.Title = "Save chart"
            dialog.Filter = "JPEG pictures (*.jpg)|*.jpg|WMF vector image (*.wmf)|*.wmf|EMF vector image (*.emf)|*.emf"
            dialog.DefaultExt = "jpg"
            If dialog.ShowDialog <> DialogResult.OK Then
                Return
            End If
            fname = dialog.FileName
        End If
        If Not CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct Then
            CommonServiceProviders.MessageBox.ShowWarning("The operation Is Not allowed In trial version. For more information regarding how To order, please check our ordering page Or Help About dialog box.", "")
            Return
        End If
        GlobalAppProperties.MyAppForms.StatusBarText = "Saving file..."
        Using Viewer As New DashboardViewer()
            Viewer.Dashboard = Dashboard
            Viewer.Size = New Size(1440, 900)
            Dim options = New DevExpress.XtraPrinting.ImageExportOptions()
            options.ExportMode = DevExpress.XtraPrinting.ImageExportMode.SingleFile
            ' The format follows the file extension, compared case-insensitively; anything not
            ' ending in .wmf or .emf, including no extension, is written as JPEG.
            If fname.ToLower().EndsWith(".wmf") Then
                options.Format = System.Drawing.Imaging.ImageFormat.Wmf
                Viewer.ExportToImage(fname, options)
            Else
                If fname.ToLower().EndsWith(".emf") Then
                    options.Format = System.Drawing.Imaging.ImageFormat.Emf
                    Viewer.ExportToImage(fname, options)
                Else
                    options.Format = System.Drawing.Imaging.ImageFormat.Jpeg
                    Viewer.ExportToImage(fname, options)
                End If
            End If
        End Using
        Helpers.ReportFileSavedSucesffuliy(fname)
    End Sub

    ''' <summary>
    ''' Writes straight to MyBase.Dashboard, bypassing the overloaded setter, so DisposeDashboard
    ''' and the re-apply of m_DataSet do not run, and the title keeps its default visibility.
    ''' </summary>
    Public Sub ResetDashboard()
        Dim m_newDashboard As DevExpress.DashboardCommon.Dashboard = New DevExpress.DashboardCommon.Dashboard()
        MyBase.Dashboard = m_newDashboard
        ' When the product is not registered the title text is replaced with a message naming
        ' where to buy.
        If Not CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct Then
            MyBase.Dashboard.Title.Text = $"Dashboard Title Is shown only In full version. Please go To {GlobalAppProperties.MarketingHelpers.GetUrl(AlreLor.Services.RunningApplication.IMarketingHelperService.MarketingHelperType.BUY_CONSULTING)} To buy {"Event Log Observer"}."
        End If
    End Sub

    ''' <summary>
    ''' Only custom connection-string parameters are handled; other kinds are left to the library.
    ''' </summary>
    Private Sub DashboardViewerEx_ConfigureDataConnection(sender As Object, e As DevExpress.DashboardCommon.DashboardConfigureDataConnectionEventArgs) Handles Me.ConfigureDataConnection

        Dim connection = TryCast(e.ConnectionParameters, DevExpress.DataAccess.ConnectionParameters.CustomStringConnectionParameters)
        If connection Is Nothing Then
            Return
        End If

        ' The stored connection whose name matches the layout's connection name, ignoring case,
        ' supplies fresh parameters; a name not in storage keeps the layout's own string.
        If XtraDataSourcesHelpers.DefaultConnectionStorageService.Contains(e.ConnectionName) Then
            For Each oDataConnection As DevExpress.DataAccess.Sql.SqlDataConnection In XtraDataSourcesHelpers.DefaultConnectionStorageService.GetConnections()
                If String.Equals(oDataConnection.Name, e.ConnectionName, StringComparison.OrdinalIgnoreCase) Then
                    e.ConnectionParameters = oDataConnection.CreateDataConnectionParameters()
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' The failure goes to the application's error handler, naming the connection; Handled and
    ''' Cancel are set so the viewer neither shows its own error handling nor keeps trying that
    ''' source.
    ''' </summary>
    Private Sub DashboardViewerEx_ConnectionError(sender As Object, e As DevExpress.DashboardCommon.DashboardConnectionErrorEventArgs) Handles Me.ConnectionError
        ExceptionHandler.HandleAppException(String.Format("Dashboard Error: failed to connect to the external data source '{0}'. Please edit the data sources connection in the Dashboard Designer.", e.ConnectionName), e.Exception)
        e.Handled = True
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Runs for each item control the viewer creates: charts have DirectX painting turned off, and
    ''' grids get an always-visible find panel and the shared column formatting.
    ''' </summary>
    Private Sub dashboardViewer1_DashboardItemControlCreated(sender As System.Object, e As DevExpress.DashboardWin.DashboardItemControlEventArgs) Handles Me.DashboardItemControlCreated
        If e.ChartControl IsNot Nothing Then
            e.ChartControl.UseDirectXPaint = False
        End If
        If e.GridControl IsNot Nothing Then
            ' The main view is cast to GridView without a check, which assumes grid items always
            ' use that view type.
            Dim gv As GridView = CType(e.GridControl.MainView, GridView)
            gv.OptionsFind.AlwaysVisible = True
            Call AlreLor.WinForms.XtraGridHelpers.HelperFunctions.FormatColumns(gv, True)

        End If
    End Sub


    ''' <summary>
    ''' Builds an HTML summary of the double-clicked point for the preview pane: first the dimension
    ''' values on each axis, then the measures at that point.
    ''' </summary>
    Private Sub DashboardViewerEx_DashboardItemDoubleClick(sender As Object, e As DevExpress.DashboardWin.DashboardItemMouseActionEventArgs) Handles Me.DashboardItemDoubleClick

        Dim sBuff As New Text.StringBuilder()
        ' Axes without a point under the cursor add nothing; each dimension that has a value adds
        ' a bold, HTML-escaped name and its display text, followed by a line break.
        For Each axisName As String In e.Data.GetAxisNames()
            Dim pointAll As ViewerData.AxisPoint = e.GetAxisPoint(axisName)
            If pointAll IsNot Nothing Then
                For Each dimensionDescriptor As ViewerData.DimensionDescriptor In e.Data.GetDimensions(axisName)
                    Dim value As DimensionValue = pointAll.GetDimensionValue(dimensionDescriptor)
                    If value IsNot Nothing Then
                        sBuff.AppendLine(String.Format(vbTab & vbTab & "<b>{0}:</b><br/> {1}", StringHelpers.StringToHtml(dimensionDescriptor.Name), StringHelpers.StringToHtml(value.DisplayText)))
                        sBuff.AppendLine("<br />")
                    End If
                Next
            End If
        Next
        ' Slicing by each axis point in turn narrows the data to the clicked cell, so the measure
        ' values below belong to that point rather than to totals.
        Dim dataUnderCursor As ViewerData.MultiDimensionalData = e.Data
        For Each axisName As String In e.Data.GetAxisNames()
            Dim pointAll As ViewerData.AxisPoint = e.GetAxisPoint(axisName)
            If pointAll IsNot Nothing Then
                dataUnderCursor = dataUnderCursor.GetSlice(pointAll)
            End If
        Next
        ' Each measure value goes through CStr, so a Nothing value becomes an empty string.
        ' Example: a chart clicked on argument "Error" with measure Count of 42 gives a "Count"
        ' line showing 42 after the "Error" line.
        For Each measure In e.Data.GetMeasures()
            sBuff.AppendLine(String.Format(vbTab & "<b>{0}:</b><br/> {1}", StringHelpers.StringToHtml(measure.Name), StringHelpers.StringToHtml(CStr(dataUnderCursor.GetValue(measure).Value))))
            sBuff.AppendLine("<br />")
        Next
        ' If there was nothing to show, the preview keeps its previous content.
        If sBuff.Length > 0 Then
            GlobalAppProperties.MyAppForms.SetPreviewContent(sBuff.ToString())
        End If

    End Sub
End Class
