' Reads text logs line by line and turns each line into a record, using a regex and a field list
' loaded from an XML config. OpenInput loads the config through LoadConfig and opens a
' MultiFileReader over the input path. ReadRecord pulls the next line and ParseLine fills the
' field list, which GetValue then serves. The list starts with three fixed entries, Filename,
' RowNumber and RecordNumber, followed by the configured fields, whose names are looked up as
' named capture groups. OpenInput must run before any other call, because it creates both _fields
' and _reader.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization
Imports AlreLor.LogParser.InputFormats.Helpers
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class RegexInputFormat
    Implements ILogParserInputContext

    'Each line that matches this regex will be its own record.
    Private _fields As List(Of Field)
    Private _lineRegex As Regex
    Private _reader As MultiFileReader
    ''' <summary>
    ''' Counts lines that failed to match since the last OpenInput. A limit of -1 turns the check
    ''' off, while the default of 0 makes the first non-matching line an error.
    ''' </summary>
    Private m_numInvalidRecords As Integer = 0
    Private _numInvalidRecordsToAllow As Integer = 0
    Private _replaceInvalidFieldsWithNull As Boolean = False
    Private _TextLinesToSkip As Int32 = 0
    ''' <summary>
    ''' Counts every line passed to ParseLine, whether it matched or not.
    ''' </summary>
    Private _CurrentRecordNumber As Int32 = 0
    ''' <summary>
    ''' A name with no backslash is looked for in the assembly's folder (see LoadConfig).
    ''' </summary>
    Private _fileName As String = "regexconfig.xml"
    Public Property ConfigFile() As String
        Get
            Return _fileName
        End Get
        Set(value As String)
            _fileName = value
        End Set
    End Property
    Public Property NumberOfInvalidRecordsToAllow As Int32
        Get
            Return _numInvalidRecordsToAllow
        End Get
        Set(value As Int32)
            _numInvalidRecordsToAllow = value
        End Set
    End Property
    Public Property ReplaceInvalidFieldsWithNull As Boolean
        Get
            Return _replaceInvalidFieldsWithNull
        End Get
        Set(value As Boolean)
            _replaceInvalidFieldsWithNull = value
        End Set
    End Property
    Public Property TextLinesToSkip As Int32
        Get
            Return _TextLinesToSkip
        End Get
        Set(value As Int32)
            _TextLinesToSkip = value
        End Set
    End Property
    Private _CodePage As Integer = System.Text.Encoding.UTF8.CodePage
    <Description("Code page of the log files. Default is UTF-8.")>
    Public Property CodePage() As Integer
        Get
            Return _CodePage
        End Get
        Set(value As Integer)
            _CodePage = value
        End Set
    End Property


    Private _Recurse As Integer = 0
    <[Description]("Recursion level (max subdirectory recursion level). 0 disables subdirectory recursion; -1 enables unlimited recursion.")>
    <DefaultValue(0)>
    Public Property Recurse() As Integer
        Get
            Return Me._Recurse
        End Get
        Set(ByVal value As Integer)
            Me._Recurse = value
        End Set
    End Property


    Private _IgnoreErrors As Boolean = False
    <[Description]("Ignore errors (set error fields to NULL). Set to TRUE when debugging RegEx configuration.")>
    Public Property IgnoreErrors As Boolean
        Get
            Return _IgnoreErrors
        End Get
        Set(value As Boolean)
            _IgnoreErrors = value
        End Set
    End Property

    Public Sub OpenInput(from As String) Implements ILogParserInputContext.OpenInput
        Try
            ' The counters are reset before the config is loaded, so reopening numbers records
            ' from 1 again.
            _CurrentRecordNumber = 0
            m_numInvalidRecords = 0

            LoadConfig(_fileName)
            If _fields Is Nothing Then
                Throw New Exception("No config file specified.")
            End If

            _reader = New MultiFileReader(from, TextLinesToSkip, CodePage, Recurse, False)
        Catch ex As Exception
            ' Any failure is shown to the user in a dialog and then thrown on to the caller.
            System.Windows.Forms.MessageBox.Show($"OpenInput error: {ex.Message}", "Regular Expression Input Format Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw ex
        End Try
    End Sub

    Public Function GetFieldCount() As Integer Implements ILogParserInputContext.GetFieldCount
        ' The count includes the three fixed leading fields, so it is the configured field count
        ' plus 3.
        Return _fields.Count
    End Function

    Public Function GetFieldName(index As Integer) As String Implements ILogParserInputContext.GetFieldName
        Return _fields(index).Name
    End Function

    Public Function GetFieldType(index As Integer) As Integer Implements ILogParserInputContext.GetFieldType
        Return _fields(index).TypeNumber
    End Function

    Public Function ReadRecord() As Boolean Implements ILogParserInputContext.ReadRecord
        Try
            ' GetNextLine returns Nothing when all files are used up, and ParseLine then returns
            ' False, which ends reading.
            Return ParseLine(_reader.GetNextLine())
        Catch ex As Exception
            If Not IgnoreErrors Then
                System.Windows.Forms.MessageBox.Show($"Record read error in line {_reader.CurrentLineNum} of file {_reader.CurrentFilename}: {ex.Message}", "Regular Expression Input Format Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Throw
            End If
            ' With IgnoreErrors a line whose field failed still gives its record, with that field
            ' and the ones after it NULL. A file that could not be opened (line number 0) is
            ' skipped.
            If _reader.CurrentLineNum = 0 Then Return ReadRecord()
            Return True
        End Try
    End Function

    Public Function GetValue(index As Integer) As Object Implements ILogParserInputContext.GetValue
        ' Filename and row number come straight from the reader, not from their placeholder Field
        ' objects. Index 2 and above come from _fields, as set by ParseLine.
        Select Case index
            Case 0
                Return _reader.CurrentFilename
            Case 1
                Return _reader.CurrentLineNum()
            Case Else
                Return _fields(index).Value
        End Select
    End Function

    Public Sub CloseInput(abort As Boolean) Implements ILogParserInputContext.CloseInput
        _reader.Close()
    End Sub

    Private Function ParseLine(currLine As String) As Boolean
        _CurrentRecordNumber += 1
        _fields(1).Value = _reader.CurrentLineNum()
        _fields(2).Value = _CurrentRecordNumber
        ' The configured fields are cleared first, so a non-matching line or an absent group gives
        ' Nothing rather than the previous record's value.
        For i = 3 To _fields.Count - 1
            _fields(i).Value = Nothing
        Next

        If currLine IsNot Nothing Then
            Dim match As Match = _lineRegex.Match(currLine)
            If match.Success Then
                For i = 3 To _fields.Count - 1
                    Dim value As Object = Nothing
                    Dim data As String = Nothing
                    Try
                        ' Fields are matched to groups by name. A name that no group in the regex
                        ' has gives an unsuccessful Group, so that field stays Nothing.
                        Dim group As Group = match.Groups(_fields(i).Name)
                        If group.Success Then
                            data = group.Value
                            Select Case _fields(i).Type
                                Case FieldType.Integer
                                    ' Parsing uses the current culture. Text that is not a number,
                                    ' or that is out of range for the type, throws and is handled
                                    ' by the Catch below.
                                    value = Int32.Parse(data)
                                Case FieldType.Real
                                    value = Double.Parse(data)
                                Case FieldType.Timestamp
                                    If Not String.IsNullOrEmpty(_fields(i).Format) Then
                                        ' With a Format set, the text must match it exactly. The
                                        ' Nothing provider means the current culture is used.
                                        value = DateTime.ParseExact(data, _fields(i).Format, Nothing)
                                    Else
                                        ' Text that is not a date leaves the field Nothing.
                                        Dim timestamp As DateTime
                                        If DateTime.TryParse(data, timestamp) Then value = timestamp
                                    End If
                                Case FieldType.String
                                    value = data
                                Case Else
                            End Select
                        End If
                    Catch ex As Exception
                        ' With ReplaceInvalidFieldsWithNull on, the error is swallowed and the
                        ' field is stored as Nothing. Otherwise the exception goes up to
                        ' ReadRecord.
                        If Not _replaceInvalidFieldsWithNull Then
                            Throw New System.IO.InvalidDataException($"Error parsing field.{vbLf}{_fields(i)}{vbLf}Value: '{data}'", ex)
                        End If
                    End Try
                    _fields(i).Value = value
                Next
            Else
                ' AndAlso means the counter is not touched at all when the limit is -1. Example:
                ' with a limit of 2, the third non-matching line raises the count to 3 > 2, and
                ' that line throws.
                If _numInvalidRecordsToAllow <> -1 AndAlso Threading.Interlocked.Increment(m_numInvalidRecords) > _numInvalidRecordsToAllow Then
                    Throw New System.IO.InvalidDataException($"At least {m_numInvalidRecords} lines did not match regex.{vbLf}Regex: {_lineRegex}{vbLf}File: {_reader.CurrentFilename}{vbTab}Line #:{_reader.CurrentLineNum}{vbLf}Line: '{currLine}'")
                End If
            End If

            ' A line that did not match still gives a record, with only the three fixed fields
            ' filled in.
            Return True

        End If
        Return False
    End Function

    Private Sub LoadConfig(configFile As String)
        ' Example: "regexconfig.xml" becomes the assembly's folder, then "\", then that name. Any
        ' value that holds a backslash is used as given.
        If configFile.IndexOf("\") < 0 Then
            configFile = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location).TrimEnd("\"c) & "\" & configFile
        End If
        Dim xs As New XmlSerializer(GetType(RegexConfig))
        Dim rc As RegexConfig
        Using fs As New FileStream(configFile, FileMode.Open, FileAccess.Read)
            Dim reader As XmlReader = XmlReader.Create(fs)
            rc = CType(xs.Deserialize(reader), RegexConfig)
        End Using

        ' Singleline lets "." match line breaks too. Compiled trades a slower first build for
        ' faster matching on every line.
        _lineRegex = New Regex(rc.regex, RegexOptions.Singleline Or RegexOptions.Compiled)
        _fields = New List(Of Field)(rc.fields.field.Count + 2)

        Dim fnameField As New Field("Filename", FieldType.String, Nothing)
        fnameField.Value = "This Field object is a placeholder and should not be accessed by the code [See GetValue()]."
        _fields.Add(fnameField)

        Dim rowField As New Field("RowNumber", FieldType.Integer, Nothing)
        fnameField.Value = "This Field object is a placeholder and should not be accessed by the code [See GetValue()]."
        _fields.Add(rowField)

        Dim RecNumberField As New Field("RecordNumber", FieldType.Integer, Nothing)
        fnameField.Value = "This Field object is a placeholder and should not be accessed by the code [See GetValue()]."
        _fields.Add(RecNumberField)

        ' Configured fields are added after the three fixed ones, so the k-th configured field
        ' (counting from 0) sits at index k+3.
        For Each fConfig As configFieldsField In rc.fields.field
            _fields.Add(New Field(fConfig.name.ToString(), fConfig.type, fConfig.format))
        Next
    End Sub

    Public Function GetInputTypeCode() As String Implements ILogParserInputContext.GetInputTypeCode
        Throw New NotImplementedException()
    End Function
End Class
