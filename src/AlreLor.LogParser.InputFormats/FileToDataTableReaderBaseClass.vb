' Reads a queue of files one at a time into a DataTable and hands LogParser one row per ReadRecord
' call. Column names and types come from the table's columns. OpenInput expands the input pattern
' into the file queue and asks the derived class for an empty table. ReadRecord calls
' LoadDataTable on the next file whenever the current rows are used up, and skips files that add
' no rows. GetValue, GetFieldName and GetFieldType all read the shared m_dt, and CloseInput
' disposes it.
Imports LogParser
Imports AlreLor.LogParser.InputFormats.Helpers

Imports System.Text
Imports System.IO

Public MustInherit Class FileToDataTableReaderBaseClass
    Implements ILogParserInputContext

    ' as member to load all records with few formats that needs it
    Protected m_dt As DataTable = Nothing

    ''' <summary>
    ''' Index of the row in m_dt that GetValue reads. It restarts at 0 each time the next file's
    ''' rows replace the table contents.
    ''' </summary>
    Private m_currentRecord As Integer = 0

    ' abstract functions to implemen in the base input formats that extends this class

    Protected _files As Queue(Of String) = Nothing
    ''' <summary>
    ''' Builds the table and its columns. ReadRecord counts m_dt.Rows right after calling
    ''' LoadDataTable, so the rows loaded for a file have to end up in m_dt for them to be read.
    ''' </summary>
    Protected MustOverride Function CreateDataTable() As DataTable
    Protected MustOverride Sub LoadDataTable(fname As String)
    Public MustOverride Function GetInputTypeCode() As String Implements ILogParserInputContext.GetInputTypeCode

    Public Sub CloseInput(abort As Boolean) Implements ILogParserInputContext.CloseInput
        ' The table is disposed whether or not the read was aborted.
        m_dt.Dispose()
    End Sub

    Public Function GetFieldCount() As Integer Implements ILogParserInputContext.GetFieldCount
        Return m_dt.Columns.Count
    End Function

    Public Function GetFieldName(index As Integer) As String Implements ILogParserInputContext.GetFieldName
        Return m_dt.Columns(index).ColumnName
    End Function

    Public Function GetFieldType(index As Integer) As Integer Implements ILogParserInputContext.GetFieldType
        ' IF ANY NOT HANDLED, EXCEPTION THROWS. CHECK HELP FILE FOR MORE TYPES
        Dim t As FieldType = FieldType.String
        ' Int32 and Int64 map to Integer, DateTime maps to Timestamp, and Double, Single and
        ' Decimal map to Real. Any other column type, Boolean included, falls through to the
        ' String default set above.
        If m_dt.Columns(index).DataType Is GetType(System.Int32) OrElse m_dt.Columns(index).DataType Is GetType(System.Int64) Then
            t = FieldType.Integer
        ElseIf m_dt.Columns(index).DataType Is GetType(System.DateTime) Then
            t = FieldType.Timestamp
        ElseIf m_dt.Columns(index).DataType Is GetType(System.Double) OrElse m_dt.Columns(index).DataType Is GetType(System.Single) OrElse m_dt.Columns(index).DataType Is GetType(System.Decimal) Then
            t = FieldType.Real
        End If
        Return t
    End Function

    Public Function GetValue(index As Integer) As Object Implements ILogParserInputContext.GetValue
        Dim row As DataRow = m_dt.Rows(m_currentRecord)
        If (IsDBNull(row(index))) Then
            Return Nothing
        Else
            Return row(index)
        End If
    End Function

    Public Sub OpenInput(from As String) Implements ILogParserInputContext.OpenInput
        Try
            ' Recurse is passed to MultiFileReader, whose Files queue becomes the list of paths
            ' that ReadRecord dequeues in order.
            Dim m As MultiFileReader = New MultiFileReader(from, 0, System.Text.Encoding.UTF8.CodePage,
            Me.Recurse, False)
            _files = m.Files
            m_dt = CreateDataTable()
            m_currentRecord = 0
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(String.Format("OpenInput error: {0}", ex.Message), "Regular Expression Input Format Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Throw ex
        End Try
    End Sub

    Public Function ReadRecord() As [Boolean] Implements ILogParserInputContext.ReadRecord
        Try

            If m_dt Is Nothing Then

                m_dt = CreateDataTable()
                m_currentRecord = 0

            End If

            ' Rows.Count - 1 is the last row index. A 3-row table yields rows 0, 1 and 2, and the
            ' fourth call moves on to the next file. On the first call the table is empty, so 0 >=
            ' -1 holds and the first file is loaded.
            If m_currentRecord >= m_dt.Rows.Count - 1 Then

                If _files.Count > 0 Then

                    ' Rows are cleared once. Files are then dequeued until one of them adds rows,
                    ' so files that load nothing are consumed without producing a record.
                    m_dt.Rows.Clear()
                    Do
                        LoadDataTable(_files.Dequeue())

                    Loop Until m_dt.Rows.Count > 0 Or _files.Count = 0

                    ' The input ends only when the queue is drained and no file added rows. A last
                    ' file that does add rows still returns True here.
                    If m_dt.Rows.Count = 0 AndAlso _files.Count = 0 Then

                        Return False

                    Else

                        'datatable not empty
                        m_currentRecord = 0

                        Return True

                    End If

                Else

                    Return False

                End If

            Else

                m_currentRecord += 1
                Return True

            End If
        Catch ex As Exception

            ' The error is passed to the application's exception handler and then rethrown to
            ' LogParser.
            CommonServiceProviders.ExceptionHandler.HandleAppException("LPL Plugin Error in ReadRecord: ", ex)

            Throw ex

        End Try

    End Function

    <System.ComponentModel.Description("Recursion level (max subdirectory recursion level). 0 disables subdirectory recursion; -1 enables unlimited recursion.")>
    <System.ComponentModel.DefaultValue(0)>
    Public Property Recurse As Integer = 0

    Protected Sub New()

    End Sub

End Class
