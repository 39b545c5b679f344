' Builds dashboard content from the data the editor holds. A ribbon button adds a grid item with a
' column for each field of the designer's selected data source and member. SetDataSet pushes a
' DataSet, DataTable or other object into the dashboard as data sources named DataSource1,
' DataSource2 and so on, then reloads the designer. Chart item controls created by the designer
' have DirectX painting turned off.
Imports DevExpress.Printing.Core.Native.DataEditors
Imports DevExpress.DashboardWin.Native
Imports DevExpress.DataAccess.Sql
Imports DevExpress.DashboardCommon
Imports DevExpress.DataAccess.Native.ConnectionParameters
Imports DevExpress.DataAccess.Excel
Imports DevExpress.DataAccess
Imports DevExpress.DataAccess.Native
Imports DevExpress.DataAccess.ObjectBinding
Imports System.Data.SQLite
Imports AlreLor.Extensions

Partial Public Class frmDashboardEdit
  Inherits DevExpress.XtraBars.Ribbon.RibbonForm

  ''' <summary>
  ''' Columns come from the selected source's schema. Excel and SQL sources supply a ViewDescriptor
  ''' of FieldDescriptors, and an object source wrapping a DataTable supplies its DataColumns;
  ''' calculated fields are appended after either.
  ''' </summary>
  Private Sub AddGridWithAllFields()
    Dim ds = DashboardDesigner1.SelectedDataSource
    Dim dashboardGrid1 As New GridDashboardItem

    Dim dsDesc As ViewDescriptor = Nothing
    If TypeOf ds Is DashboardExcelDataSource Then
      dsDesc = CType(ds, DashboardExcelDataSource).GetHiddenProperty(Of ViewDescriptor)("ResultSchema")
    ElseIf TypeOf ds Is DashboardSqlDataSource Then

      ' For SQL sources, ResultSchema holds one view per query and is read late-bound as Object,
      ' so Count and indexing resolve at run time. The view is picked by the position in Queries
      ' of the selected data member's query: for example, the second query maps to index 1.
      Dim x = CType(ds, DashboardSqlDataSource).GetHiddenProperty(Of Object)("ResultSchema")
      If x.Count > 0 Then
        dsDesc = x(CType(ds, DashboardSqlDataSource).Queries.IndexOf(CType(ds, DashboardSqlDataSource).Queries(DashboardDesigner1.SelectedDataMember)))
      End If

    End If

    ' Stays Nothing for object sources and for SQL sources whose schema is empty, so no schema
    ' columns are added in those cases.
    If dsDesc IsNot Nothing Then  'DataSource was a single table

      For i As Integer = 0 To dsDesc.Count - 1


        Dim fieldDesc As FieldDescriptor = DirectCast(dsDesc(i), FieldDescriptor)
        Dim dim1 As New Dimension(fieldDesc.Name)

        Dim gridDimension1 As New GridDimensionColumn(dim1)
        gridDimension1.DisplayMode = GridDimensionColumnDisplayMode.Value
        dashboardGrid1.Columns.Add(gridDimension1)
      Next
    End If

    If TypeOf ds Is DashboardObjectDataSource Then

      ' Only a DataTable payload is read; other object data gets no field columns here.
      If TypeOf ds.Data Is System.Data.DataTable Then
        Dim dt As DataTable = TryCast(ds.Data, DataTable)
        For i As Integer = 0 To dt.Columns.Count - 1


          Dim fieldDesc As DataColumn = dt.Columns(i)
          Dim dim1 As New Dimension(fieldDesc.ColumnName)

          Dim gridDimension1 As New GridDimensionColumn(dim1)
          gridDimension1.DisplayMode = GridDimensionColumnDisplayMode.Value
          dashboardGrid1.Columns.Add(gridDimension1)

        Next

      End If

    End If


    For i As Integer = 0 To ds.CalculatedFields.Count - 1
      ' Calculated fields are kept per data member, so only those bound to the member being shown
      ' become columns.
      If ds.CalculatedFields(i).DataMember = DashboardDesigner1.SelectedDataMember Then
        Dim dim1 As New Dimension(ds.CalculatedFields(i).Name)
        Dim gridDimension1 As New GridDimensionColumn(dim1)
        dashboardGrid1.Columns.Add(gridDimension1)
      End If
    Next

    ' The grid is bound to the same source and member the columns were read from, so each
    ' dimension name refers to a field of that member.
    dashboardGrid1.DataSource = ds
    dashboardGrid1.DataMember = DashboardDesigner1.SelectedDataMember

    dashboardGrid1.GridOptions.ShowHorizontalLines = True
    dashboardGrid1.GridOptions.ShowVerticalLines = True
    dashboardGrid1.GridOptions.ShowColumnHeaders = True
    dashboardGrid1.GridOptions.WordWrap = True
    dashboardGrid1.GridOptions.ColumnWidthMode() = GridColumnWidthMode.Manual
    DashboardDesigner1.Dashboard.Items.Add(dashboardGrid1)

  End Sub

  ''' <summary>
  ''' Any exception from building the grid goes to the shared exception handler instead of escaping
  ''' the click event.
  ''' </summary>
  Private Sub btnInsertGridWithFields_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem1.ItemClick
    Try
      AddGridWithAllFields()
    Catch ex As System.Exception
      CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
    End Try

  End Sub

  Private Sub dashboardViewer1_DashboardItemControlCreated(ByVal sender As System.Object, ByVal e As DevExpress.DashboardWin.DashboardItemControlEventArgs) Handles DashboardDesigner1.DashboardItemControlCreated
    ' Only chart items carry a ChartControl, so other item types pass through untouched.
    If e.ChartControl IsNot Nothing Then
      e.ChartControl.UseDirectXPaint = False
    End If

  End Sub

  ''' <summary>
  ''' Stores the object in m_DataSet and maps it onto dashboard data sources by component name. Each
  ''' table of a DataSet goes to DataSource1, DataSource2 and onward in Tables order, while a
  ''' DataTable or any other object goes to DataSource1. A source that already exists under that
  ''' name has its Data swapped instead of being added again. Its display name becomes the table
  ''' name, or the component name when the table name is empty: for example, tables Events and an
  ''' unnamed one become Events and DataSource2.
  ''' </summary>
  Public Sub SetDataSet(datasource As Object)

    m_DataSet = datasource

    Dim ds_name As String = "DataSource1"
    If TypeOf (m_DataSet) Is DataSet Then
      Dim ds As DataSet = DirectCast(m_DataSet, DataSet)
      Dim n As Integer = 1
      For Each i As DataTable In ds.Tables
        ds_name = String.Format("DataSource{0}", n)
        If Dashboard.DataSources(ds_name) Is Nothing Then
          Dim ds2 As New DevExpress.DashboardCommon.DataSource(i)
          ds2.ComponentName = ds_name

          If String.IsNullOrEmpty(i.TableName) Then
            ds2.Name = ds_name
          Else
            ds2.Name = i.TableName

          End If
          Dashboard.DataSources.Add(ds2)
        Else
          Dashboard.DataSources(ds_name).Data = i
          If String.IsNullOrEmpty(i.TableName) Then

            CType(Dashboard.DataSources(ds_name), DevExpress.DashboardCommon.Native.IDashboardComponent).Name = ds_name

          Else
            CType(Dashboard.DataSources(ds_name), DevExpress.DashboardCommon.Native.IDashboardComponent).Name = i.TableName
          End If
        End If

        n += 1
      Next

    ElseIf TypeOf (m_DataSet) Is DataTable Then

      Dim row_count As Integer = 1
      Dim dt As DataTable = DirectCast(m_DataSet, DataTable)

      ds_name = String.Format("DataSource{0}", row_count)
      If Dashboard.DataSources(ds_name) Is Nothing Then

        Dim ds2 As New DevExpress.DashboardCommon.DataSource(dt)
        ds2.ComponentName = ds_name

        If String.IsNullOrEmpty(dt.TableName) Then
          ds2.Name = ds_name
        Else
          ds2.Name = dt.TableName

        End If
        Dashboard.DataSources.Add(ds2)
      Else
        Dashboard.DataSources(ds_name).Data = dt

        If String.IsNullOrEmpty(dt.TableName) Then

          CType(Dashboard.DataSources(ds_name), DevExpress.DashboardCommon.Native.IDashboardComponent).Name = ds_name

        Else
          CType(Dashboard.DataSources(ds_name), DevExpress.DashboardCommon.Native.IDashboardComponent).Name = dt.TableName
        End If
      End If

      row_count += 1

    Else
      ' ds_name still holds its initial DataSource1 here, so a non-table object takes the first
      ' slot.
      If Dashboard.DataSources(ds_name) Is Nothing Then
        Dim ds2 As New DevExpress.DashboardCommon.DataSource(m_DataSet)
        ds2.Name = ds_name
        ds2.ComponentName = ds_name

        Dashboard.DataSources.Add(ds2)
        ds2.Data = m_DataSet
      Else
        Dashboard.DataSources(ds_name).Data = m_DataSet
      End If

    End If

    ' This parses as (Dashboard?.DataSources Is Nothing) = False, so the designer reloads only
    ' when a data source collection exists.
    If Dashboard?.DataSources Is Nothing = False Then
      DashboardDesigner1.ReloadData()
    End If

  End Sub

End Class
