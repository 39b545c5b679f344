Imports System.ComponentModel
Imports AlreLor.LogParser.Base
Imports AlreLor.LogParser.InputFormats.Helpers
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Data
Imports System.Net
Imports System.Text

Public Class ExcelFileInput
  Inherits FileToDataTableReaderBaseClass

  <Description("True if the spreadsheet contains headers, false otherwise. Default is true.")>
  <System.ComponentModel.DefaultValue(True)>
  Public Property HasHeaders As Boolean = True

  <Description("True to read ""intermixed"" data columns as text, false otherwise. Default is true.")>
  <System.ComponentModel.DefaultValue(True)>
  Public Property HasMixedData As Boolean = True

  Protected Overrides Function CreateDataTable() As DataTable
    m_dt = New DataTable
    m_dt.Columns.Add(New DataColumn("File"))
    m_dt.Columns.Add(New DataColumn("Sheet"))
    m_dt.Columns.Add(New DataColumn("SheetId", GetType(Integer)))
    m_dt.Columns.Add(New DataColumn("RecordNumber", GetType(Integer)))
    ' Every file is opened once to collect the union of all sheet column names, so any sheet row
    ' can be copied by name later.
    For Each file As String In _files
      Dim xlsr As New ExcelReader(file, HasHeaders, HasMixedData)
      For Each ws As String In xlsr.GetWorksheetList()
        For Each col As String In xlsr.GetColumnsList(ws)
          If m_dt.Columns.IndexOf(col) < 0 Then
            m_dt.Columns.Add(New DataColumn(col))
          End If
        Next
      Next
    Next
    Return m_dt
  End Function

  Protected Overrides Sub LoadDataTable(fname As String)

    ' Only rows are cleared; the columns built in CreateDataTable are kept for every file.
    m_dt.Rows.Clear()
    Dim xlsr As New ExcelReader(fname, HasHeaders, HasMixedData)
    Dim wsl As String() = xlsr.GetWorksheetList()
    Dim wscount As Integer = 1
    For Each workshe As String In wsl
      Dim ws As DataTable = xlsr.GetWorksheet(workshe)
      Dim reccount As Integer = 1
      For Each r As DataRow In ws.Rows()
        Dim rec As DataRow = m_dt.NewRow()
        rec("File") = fname
        rec("Sheet") = ws.TableName
        ' SheetId counts from 1 in the order GetWorksheetList returns sheets, and RecordNumber
        ' restarts at 1 for each sheet.
        rec("SheetId") = wscount
        rec("RecordNumber") = reccount
        For Each c As DataColumn In ws.Columns
          ' The target column must already exist, which holds for files that were in the list
          ' when CreateDataTable ran.
          rec(c.ColumnName) = r(c)
        Next
        m_dt.Rows.Add(rec)
        reccount = reccount + 1
      Next
      wscount = wscount + 1
    Next
  End Sub

  Public Overrides Function GetInputTypeCode() As String
    Throw New NotImplementedException()
  End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Public Class HtmlTableReader
  Inherits FileToDataTableReaderBaseClass

  <Description("True if the first row contains headers, false otherwise. If table have TH tags this is considered as header. Default is False.")>
  <System.ComponentModel.DefaultValue(False)>
  Public Property FirstRowIsHeader As Boolean = False

  <Description("Get th data only from this TableId (ignore all other tables in the HTML). Useful when tables are used for page layout. Default is empty string.")>
  <System.ComponentModel.DefaultValue("")>
  Public Property TableId As String = ""

  Private m_currentFile As Integer = 0

  Protected Overrides Function CreateDataTable() As System.Data.DataTable
    m_currentFile = 0
    m_dt = New DataTable
    m_dt.Columns.Add(New DataColumn("ParsedFile"))
    m_dt.Columns.Add(New DataColumn("TableId"))
    m_dt.Columns.Add(New DataColumn("RecordNumber", GetType(Integer)))
    m_currentFile = 0
    ' Loads the first file here so the columns of its tables exist before the table is returned.
    LoadDataTable(_files.ElementAtOrDefault(0))
    Return m_dt
  End Function

  Protected Overrides Sub LoadDataTable(fname As String)
    m_currentFile += 1
    ' Every call except the second clears the rows and loads the file; the second call keeps the
    ' rows already in the table.
    If m_currentFile <> 2 Then
      ' Clear removes rows only, so columns added from earlier files stay and the shared schema
      ' only grows.
      m_dt.Clear()
      Dim rt As DataSet = GetTablesFromHtmlPage(fname)
      Dim tableNum As Integer = 1
      For Each t As DataTable In rt.Tables
        ' TableId is compared with the DataTable name, not an HTML id attribute. The DataSet
        ' names unnamed tables by position, so the third <table> in a page is "Table3".
        If TableId <> "" AndAlso t.TableName <> TableId Then
          ' skip table
        Else
          For Each strx As DataColumn In t.Columns
            ' A column is added the first time any kept table uses its name, with that table's
            ' data type.
            If m_dt.Columns(strx.ColumnName) Is Nothing Then
              m_dt.Columns.Add(strx.ColumnName, strx.DataType)
            End If
          Next

          ' RecordNumber restarts at 1 for each table and counts only the data rows copied from
          ' it.
          Dim recnum As Integer = 1
          For Each r As DataRow In t.Rows
            Dim dr As DataRow = m_dt.NewRow()
            dr("ParsedFile") = fname
            dr("TableId") = t.TableName
            dr("RecordNumber") = recnum
            For Each c As DataColumn In t.Columns
              dr(c.ColumnName) = r(c)
            Next
            m_dt.Rows.Add(dr)
            recnum += 1
          Next
        End If
        tableNum = tableNum + 1
      Next
    End If
  End Sub

  Private Function GetTablesFromHtmlPage(strURL As String) As DataSet
    Dim strSource As String
    ' Only http and https prefixes, in any case, are downloaded; anything else is read as a
    ' local file path.
    If strURL.StartsWith("HTTP://", StringComparison.OrdinalIgnoreCase) OrElse strURL.StartsWith("HTTPS://", StringComparison.OrdinalIgnoreCase) Then
      Using wClient As New WebClient()
        strSource = wClient.DownloadString(strURL)
      End Using
    Else
      strSource = File.ReadAllText(strURL)
    End If

    Return ConvertHTMLTablesToDataSet(strSource)
  End Function

  Private Function ConvertHTMLTablesToDataSet(ByVal HTML As String) As DataSet
    ' initiates the DataSet objects.
    Dim DS As New DataSet()

    ' initiates the DataTable object
    Dim DT As DataTable = Nothing

    ' initiates the DataTable Rows
    Dim DR As DataRow = Nothing

    ' Tables, regular expression
    Dim RegExpTables As String = "<table[^>]*>(.*?)</table>"

    ' Table Headers (TH), regular expression
    Dim RegExpTableHeaders As String = "<th[^>]*>(.*?)</th>"

    ' Table Rows (TR), regular expression
    Dim RegExpTableRows As String = "<tr[^>]*>(.*?)</tr>"

    ' Table Columns (TD), regular expression
    Dim RegExpTableColumns As String = "<td[^>]*>(.*?)</td>"

    ' identifies thethe columns were already created
    Dim AlreadySetColumns As Boolean = False

    ' identifies the columns count, so it's
    ' verified in the other rows if it has
    ' the same columns count.
    Dim ColumnsCount As Integer = 0

    ' initiates the table rows count
    Dim RowNumber As Integer = 0

    ' Search for Tables (TABLE) tags in
    ' HTML page
    Dim MT As MatchCollection = Regex.Matches(HTML, RegExpTables, RegexOptions.Singleline Or RegexOptions.Multiline Or RegexOptions.IgnoreCase)

    ' cicles into found tables
    For Each t As Match In MT

      ' Row and header state are reset for each table, so header detection is decided separately
      ' for each table.
      RowNumber = 0
      AlreadySetColumns = False

      DT = New DataTable()

      ' identifies if the HTML table has Table
      ' Headers (TH) to name the columns
      If t.Value.IndexOf("<th", StringComparison.OrdinalIgnoreCase) >= 0 Then

        AlreadySetColumns = True

        Dim mth As MatchCollection = Regex.Matches(t.Value, RegExpTableHeaders, RegexOptions.Singleline Or RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        For Each h As Match In mth

          ' gets clean columns titles from Table Headers (TH)
          Dim c As String = HTMLToText(h.Groups(1).ToString())

          ' avoids duplicated columns titles
          Dim l1 As Integer = 0
          ' Repeated titles get a number suffix: three "Name" headers become "Name", "Name1" and
          ' "Name2".
          While DT.Columns.IndexOf(c & If(l1 = 0, "", "" & l1)) >= 0
            l1 += 1
          End While

          ' adds the column to the DataTable
          DT.Columns.Add(c & If(l1 = 0, "", "" & l1))
        Next

      ElseIf Not FirstRowIsHeader Then

        ' creates the "Column N" columns number to fit all data 
        Dim columns As Integer = Regex.Matches(Regex.Match(Regex.Matches(t.Value, RegExpTables, RegexOptions.Singleline Or RegexOptions.Multiline Or RegexOptions.IgnoreCase)(0).ToString(), RegExpTableRows, RegexOptions.Singleline Or RegexOptions.Multiline Or RegexOptions.IgnoreCase).ToString(), RegExpTableColumns, RegexOptions.Singleline Or RegexOptions.Multiline Or RegexOptions.IgnoreCase).Count
        For counter As Integer = 1 To columns
          DT.Columns.Add("Column " & counter)
        Next

        AlreadySetColumns = True
      End If

      ' goes to Table Rows (TR)
      Dim MTR As MatchCollection = Regex.Matches(t.Value, RegExpTableRows, RegexOptions.Singleline Or RegexOptions.Multiline Or RegexOptions.IgnoreCase)
      For Each tr As Match In MTR

        ' if there is no columns already set (VI) and if
        ' the first row should be treated as header,
        ' use it as the columns name
        If RowNumber = 0 AndAlso Not AlreadySetColumns AndAlso FirstRowIsHeader Then

          Dim MTD As MatchCollection = Regex.Matches(tr.Value, RegExpTableColumns, RegexOptions.Singleline Or RegexOptions.Multiline Or RegexOptions.IgnoreCase)
          For Each td As Match In MTD

            ' gets clean columns titles from Table Columns (TD)
            Dim c As String = HTMLToText(td.Groups(1).ToString())

            ' avoids duplicated columns titles
            Dim l1 As Integer = 0
            While DT.Columns.IndexOf(c & If(l1 = 0, "", "" & l1)) >= 0
              l1 += 1
            End While

            ' adds the column to the DataTable
            DT.Columns.Add(c & If(l1 = 0, "", "" & l1))
            ColumnsCount += 1

          Next

          AlreadySetColumns = True
          RowNumber += 1
        Else

          If AlreadySetColumns Then
            DR = DT.NewRow()
            ' Cells are written by position, so a short row leaves its trailing columns empty.
            ColumnsCount = 0

            Dim mtd As MatchCollection = Regex.Matches(tr.Value, RegExpTableColumns, RegexOptions.Singleline Or RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            For Each td As Match In mtd

              ' adds the data for each column from Table Columns (TD)
              If ColumnsCount >= DT.Columns.Count Then DT.Columns.Add("Column " & (ColumnsCount + 1))
              DR(ColumnsCount) = HTMLToText(td.Groups(1).ToString())
              ColumnsCount += 1
            Next

            DT.Rows.Add(DR)
          End If

          RowNumber += 1
        End If

      Next

      ' adds the DataTable to the DataSet
      DS.Tables.Add(DT)
    Next

    ' returns the DataSet
    Return DS
  End Function

  ''' <summary>
  ''' This function clears the HTML tags
  ''' from a string. Is a very basic and simple
  ''' function.
  ''' </summary>
  ''' <param name="HTMLCode" type="string">
  ''' <para>
  ''' The HTML string to be used
  ''' </para>
  ''' </param>
  ''' <returns>
  ''' The filtered string
  ''' </returns>
  Private Function HTMLToText(ByVal HTMLCode As String) As String

    ' Remove new lines since they are not visible in HTML
    HTMLCode = HTMLCode.Replace(vbLf, " ")

    ' Remove tab spaces
    HTMLCode = HTMLCode.Replace(vbTab, " ")

    ' Remove multiple white spaces from HTML
    HTMLCode = Regex.Replace(HTMLCode, "\s+", " ")

    ' Remove HEAD tag
    HTMLCode = Regex.Replace(HTMLCode, "<head.*?</head>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ' Remove any JavaScript
    HTMLCode = Regex.Replace(HTMLCode, "<script.*?</script>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ' Remove comments
    HTMLCode = Regex.Replace(HTMLCode, "<!--(.*?)-->", String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ' Insert line breaks before <p> and <br> tags
    HTMLCode = Regex.Replace(HTMLCode, "<(br|p)\b", vbCrLf & "$0", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ' Remove all tags
    Dim sb As New StringBuilder(Regex.Replace(HTMLCode, "<[^>]*>", ""))

    ' Both arrays are matched by index and must stay the same length and order.
    Dim replacement() As String = {"&nbsp;", "&quot;", "&lt;", "&gt;", "&reg;", "&copy;", "&bull;", "&trade;", "&amp;"}
    Dim toReplace() As String = {" ", ControlChars.Quote, "<", ">", ChrW(&HAE), ChrW(&HA9), ChrW(&H2022), ChrW(&H2122), "&"}

    ' replaces special characters
    For i As Integer = 0 To replacement.Length - 1
      sb.Replace(replacement(i), toReplace(i))
    Next

    Return sb.ToString()
  End Function

  Public Overrides Function GetInputTypeCode() As String
    Throw New NotImplementedException()
  End Function
End Class
