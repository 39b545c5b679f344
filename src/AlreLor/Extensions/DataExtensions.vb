Imports System.Collections.Generic
Imports System.Data
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Extensions
    Public Module DataExtensions
        ''' <summary>
        '''  Converts a {T} into a datatable
        ''' </summary>
        ''' <typeparam name="T">T class</typeparam>
        ''' <param name="collection">Instance of T class</param>
        ''' <param name="tableName">Name of the newly created datatable</param>
        ''' <returns>Newly created datatable conatining {T} values</returns>
        <Extension()>
        Public Function ToDataTable(Of T)(collection As IEnumerable(Of T), tableName As String) As DataTable
            Dim tbl As DataTable = ToDataTable(Of T)(collection)
            tbl.TableName = tableName
            Return tbl
        End Function

        ''' <summary>
        '''  Converts a {IEnumerable(Of T)} into a datatable
        ''' </summary>
        ''' <typeparam name="T">T class</typeparam>
        ''' <param name="collection">Instance of T class</param>
        ''' <returns>Newly created datatable conatining {T} values</returns>
        <Extension()>
        Public Function ToDataTable(Of T)(collection As IEnumerable(Of T)) As DataTable
            ' Columns come from the public properties of T, not of each element's runtime type.
            ' Properties of Nullable type get a column of their underlying type.
            Dim tbl As DataTable = New DataTable()

            Dim props() As PropertyInfo = GetType(T).GetProperties()

            For Each prop In props
                tbl.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))

            Next

            For Each obj In collection
                Dim r As DataRow = tbl.NewRow()
                r.BeginEdit()
                For Each prop As PropertyInfo In props
                    Try
                        r(prop.Name) = If(prop.GetValue(obj, Nothing), DBNull.Value)
                    Catch ex As Exception
                        CommonServiceProviders.Logger.Warning("Error while converting IEnumerable to DataTable. Can't get value for property " & prop.Name & ": " & ex.Message, Nothing)
                    End Try
                Next
                r.EndEdit()
                tbl.Rows.Add(r)
            Next
            Return tbl
        End Function

        ''' <summary>
        '''  Converts a {IEnumerable} into a datatable
        ''' </summary>
        ''' <param name="collection">Instance of T class</param>
        ''' <returns>Newly created datatable with object values</returns>
        <Extension()>
        Public Function ToDataTable(collection As IEnumerable) As DataTable
            ' The column set is taken from the first element's runtime type. An empty collection
            ' gives a table with no columns.
            Dim tbl As DataTable = New DataTable

            Dim objectType As Type = Nothing
            Dim props() As PropertyInfo = Nothing

            For Each obj In collection

                If objectType Is Nothing Then

                    objectType = obj.GetType

                    props = objectType.GetProperties

                    For Each prop In props
                        tbl.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
                    Next
                End If

                ' Properties of the first element's type are read from every element. On elements
                ' of another type, the read fails and is ignored, leaving those cells empty.
                Dim pp() As PropertyInfo = objectType.GetProperties

                Dim r As DataRow = tbl.NewRow()
                r.BeginEdit()
                For Each prop As PropertyInfo In pp
                    Try
                        r(prop.Name) = If(prop.GetValue(obj, Nothing), DBNull.Value)
                    Catch ex As Exception
                        'Ignore property
                    End Try

                Next
                r.EndEdit()
                tbl.Rows.Add(r)
            Next

            Return tbl
        End Function

        <Extension()>
        Public Iterator Function AsDynamicEnumerable(table As DataTable) As IEnumerable(Of IDictionary(Of String, Object))
            If Not table Is Nothing Then
                For Each row As DataRow In table.Rows
                    ' Yield each row as a dictionary of attribute name, attribute value pairs.
                    Dim dict As IDictionary(Of String, Object) = New Dictionary(Of String, Object)()
                    For Each column As DataColumn In table.Columns
                        Dim value As Object = row(column.ColumnName)
                        dict(column.ColumnName) = If(Convert.IsDBNull(value), Nothing, value)
                    Next
                    Yield dict
                Next
            End If
        End Function
    End Module
End Namespace
