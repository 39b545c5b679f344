' Loads every worksheet of an Excel workbook into memory as DataTables while the object is
' constructed, keeping the order the reader returns them. Lookups for sheet names, column names
' and whole sheets are then answered from that list. The file is opened read-only with ReadWrite
' sharing and is closed before the constructor returns.
Imports System.IO
Imports ExcelDataReader

Namespace Global.AlreLor.LogParser.Base

    ''' <summary>
    ''' Reads the worksheets of an Excel file (xls, xlsx) into data tables through ExcelDataReader.
    ''' </summary>
    Public Class ExcelReader
        ''' <summary>
        ''' Filled only by the constructor, with one table per sheet.
        ''' </summary>
        Private ReadOnly m_Sheets As New List(Of DataTable)

        ''' <param name="hasHeaders">The first row of each sheet holds the column names.</param>
        ''' <param name="mixedData">Read every value as text.</param>
        Public Sub New(fileName As String, hasHeaders As Boolean, mixedData As Boolean)
            Using stream = File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), reader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim dt As New DataTable(reader.Name)
                    Dim first = True
                    While reader.Read()
                        ' The first row fixes the column count and names; without headers that row
                        ' is also kept as data, because the Continue is skipped.
                        If first Then
                            For i = 0 To reader.FieldCount - 1
                                Dim name = If(hasHeaders, Convert.ToString(reader.GetValue(i)), "")
                                ' Blank or repeated names fall back to the position, so headers
                                ' "A", "", "A" become "A", "Column2", "Column3".
                                If String.IsNullOrWhiteSpace(name) OrElse dt.Columns.Contains(name) Then name = "Column" & (i + 1)
                                dt.Columns.Add(name, If(mixedData, GetType(String), GetType(Object)))
                            Next
                            first = False
                            If hasHeaders Then Continue While
                        End If
                        Dim row = dt.NewRow()
                        ' Fields beyond the first row's width are dropped, and columns that a
                        ' shorter row doesn't reach stay DBNull.
                        For i = 0 To Math.Min(reader.FieldCount, dt.Columns.Count) - 1
                            Dim v = reader.GetValue(i)
                            row(i) = If(v Is Nothing, DBNull.Value, If(mixedData, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), v))
                        Next
                        dt.Rows.Add(row)
                    End While
                    m_Sheets.Add(dt)
                Loop While reader.NextResult()
            End Using
        End Sub

        Public Function GetWorksheetList() As String()
            Return m_Sheets.Select(Function(x) x.TableName).ToArray()
        End Function

        Public Function GetColumnsList(worksheet As String) As String()
            Return GetWorksheet(worksheet).Columns.Cast(Of DataColumn).Select(Function(x) x.ColumnName).ToArray()
        End Function

        Public Function GetWorksheet(worksheet As String) As DataTable
            ' First throws if no sheet has this exact name.
            Return m_Sheets.First(Function(x) x.TableName = worksheet)
        End Function
    End Class

End Namespace
