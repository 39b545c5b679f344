' Treats each whole input file as one record. The reader hands over a file's full text, and a
' regex from an XML config is matched once against that text. Capture groups are assigned to
' fields by position, not by name. The field list is Filename, then RecordNumber, then the
' configured fields, plus a trailing FullRecord field holding the entire text when
' IncludeFullRecord was set before OpenInput. ReadRecord keeps the pending file's text in
' _currTextContent, and ParseTextFile consumes it and prefetches the next file's text, so the two
' share that field as a one-file look-ahead.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization
Imports AlreLor.LogParser.InputFormats.Helpers

<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class TextFileFullInput
    Implements ILogParserInputContext

    Private _fields As List(Of Field)
    Private _lineRegex As Regex
    Private _reader As MultiFileReader
    ''' <summary>
    ''' Holds the text of the file that will be parsed next. Nothing means the next ReadRecord must
    ''' fetch a file itself.
    ''' </summary>
    Private _currTextContent As String = Nothing
    ''' <summary>
    ''' Saved during parsing because the reader moves on to the next file when the following file's
    ''' text is prefetched. GetValue(0) therefore cannot ask the reader.
    ''' </summary>
    Private _currFileName As String = Nothing
    Private _CurrentRecordNumber As Int32 = 0
    Private m_numInvalidRecords As Integer = 0
    ''' <summary>
    ''' Limit on files whose text does not match the regex. -1 turns the check off.
    ''' </summary>
    Private _numInvalidRecordsToAllow As Integer = -1
    Private _replaceInvalidFieldsWithNull As Boolean = False
    Private _TextLinesToSkip As Int32 = 0
    ''' <summary>
    ''' Read by LoadConfig, so it must be set before OpenInput for the FullRecord field to exist.
    ''' </summary>
    Private _IncludeFullRecord As Boolean = False
    Private _fileName As String = "regexfileconfig.xml"
    Public Property ConfigFile() As String
        Get
            Return _fileName
        End Get
        Set(value As String)
            _fileName = value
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

    Public Property IncludeFullRecord As Boolean
        Get
            Return _IncludeFullRecord
        End Get
        Set(value As Boolean)
            _IncludeFullRecord = value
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
            ' The counters are reset so a reopened input numbers records from 1 again.
            _CurrentRecordNumber = 0
            m_numInvalidRecords = 0

            LoadConfig(_fileName)
            If _fields Is Nothing Then
                Throw New Exception("No configuration file specified.")
            End If

            _reader = New MultiFileReader(from, TextLinesToSkip, CodePage, Recurse, False)
        Catch ex As Exception
            ' Any failure is shown to the user in a dialog and then thrown on to the caller.
            System.Windows.Forms.MessageBox.Show($"OpenInput error: {ex.Message}", "Regular Expression Input Format Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw ex
        End Try
    End Sub

    Public Function GetFieldCount() As Integer Implements ILogParserInputContext.GetFieldCount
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
            ' Content may already be waiting from the prefetch in ParseTextFile. If not, the next
            ' file is read here.
            If _currTextContent Is Nothing Then
                _currTextContent = _reader.GetNextFileContent(_CodePage)
            End If
            ' Nothing even after a fetch means no files are left, which ends reading.
            If _currTextContent Is Nothing Then
                Return False
            Else
                Return ParseTextFile()
            End If
        Catch ex As Exception
            If Not IgnoreErrors Then
                System.Windows.Forms.MessageBox.Show($"Record read error in line {_reader.CurrentLineNum} of file {_reader.CurrentFilename}: {ex.Message}", "Regular Expression Input Format Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Throw
            End If
            ' With IgnoreErrors a file that could not be read is skipped. A file whose field
            ' failed still gives its record, with that field and the ones after it NULL, and the
            ' next read goes on with the next file.
            If _currTextContent Is Nothing Then Return ReadRecord()
            _currTextContent = Nothing
            Return True
        End Try
    End Function

    Public Function GetValue(index As Integer) As Object Implements ILogParserInputContext.GetValue
        ' Index 0 is the file name saved by ParseTextFile. Every other index, including
        ' RecordNumber at 1, comes from _fields.
        Select Case index
            Case 0
                Return _currFileName
            Case Else
                Return _fields(index).Value
        End Select
    End Function

    Public Sub CloseInput(abort As Boolean) Implements ILogParserInputContext.CloseInput
        _reader.Close()
    End Sub

    Private Function ParseTextFile() As Boolean
        ' One record per file, so RecordNumber counts the files parsed since OpenInput.
        _CurrentRecordNumber += 1
        _currFileName = _reader.CurrentFilename
        _fields(1).Value = _CurrentRecordNumber
        ' Everything from index 2 on is cleared, so a file that does not match, or a group that
        ' did not take part, gives Nothing rather than the previous file's value.
        For i = 2 To _fields.Count - 1
            _fields(i).Value = Nothing
        Next

        If _currTextContent IsNot Nothing Then
            ' Only the first match in the text is used. Multiline makes ^ and $ match at each line
            ' break inside the file.
            Dim match As Match = _lineRegex.Match(_currTextContent)
            If match.Success Then
                'field 0 is the entire match; field 1 is the first capture group, etc.
                Dim groupIndex As Int32 = 1
                Dim fieldIndex As Int32 = 2
                ' Groups and fields advance together (group 1 goes to field 2, group 2 to field
                ' 3), and the loop stops when either runs out. Example: with 3 groups
                ' (Groups.Count 4) and configured fields A and B, group 1 fills A, group 2 fills
                ' B, and group 3 is ignored. Fields beyond the group count stay Nothing.
                While groupIndex < match.Groups.Count AndAlso fieldIndex < _fields.Count
                    ' With IncludeFullRecord on, the last field is kept for the whole text and is
                    ' never filled from a group.
                    If _IncludeFullRecord AndAlso fieldIndex = _fields.Count - 1 Then
                        fieldIndex += 1
                        Exit While
                    End If
                    Dim value As Object = Nothing
                    Dim data As String = Nothing
                    Try
                        ' A group that did not take part in the match leaves its field Nothing
                        ' instead of parsing an empty string.
                        If match.Groups(groupIndex).Success Then
                            data = match.Groups(groupIndex).Value
                            Select Case _fields(fieldIndex).Type
                                Case FieldType.Integer
                                    value = Int32.Parse(data)
                                Case FieldType.Real
                                    value = Double.Parse(data)

                                Case FieldType.Timestamp
                                    If Not String.IsNullOrEmpty(_fields(fieldIndex).Format) Then
                                        ' With a Format set, the text must match it exactly. The
                                        ' Nothing provider means the current culture is used.
                                        value = DateTime.ParseExact(data, _fields(fieldIndex).Format, Nothing)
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
                        ' With ReplaceInvalidFieldsWithNull on, the failed field is stored as
                        ' Nothing and the loop goes on with the next group.
                        If Not _replaceInvalidFieldsWithNull Then
                            Throw New System.IO.InvalidDataException($"Error parsing field.{vbLf}{_fields(fieldIndex)}{vbLf}Value: '{data}'", ex)
                        End If
                    End Try
                    _fields(fieldIndex).Value = value
                    groupIndex += 1
                    fieldIndex += 1
                End While
                If _IncludeFullRecord Then
                    ' FullRecord gets the whole file text, not just the part the regex matched.
                    _fields(_fields.Count - 1).Value = _currTextContent
                End If
                ' Prefetches the next file so the next ReadRecord parses it without fetching.
                ' Nothing here makes that call end reading.
                _currTextContent = _reader.GetNextFileContent(_CodePage)
            Else
                ' Clearing the text makes the next ReadRecord fetch a new file. The non-matching
                ' file still yields a record with only Filename and RecordNumber set.
                _currTextContent = Nothing
                ' AndAlso skips counting when the limit is -1. Example: with a limit of 1, the
                ' second non-matching file raises the count to 2 > 1 and throws.
                If _numInvalidRecordsToAllow <> -1 AndAlso Threading.Interlocked.Increment(m_numInvalidRecords) > _numInvalidRecordsToAllow Then
                    Throw New System.IO.InvalidDataException($"At least {m_numInvalidRecords} lines did not match regex.{vbLf}Regex: {_lineRegex}{vbLf}File: {_reader.CurrentFilename}{vbTab}Line #:{_reader.CurrentLineNum}{vbLf}Line: '{_currTextContent}'")
                End If
            End If

            Return True

        End If
        Return False
    End Function

    Private Sub LoadConfig(configFile As String)
        ' A name with no backslash is resolved against the folder of the running assembly. Any
        ' other value is used as given.
        If configFile.IndexOf("\") < 0 Then
            configFile = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location).TrimEnd("\"c) & "\" & configFile
        End If
        Dim xs As New XmlSerializer(GetType(RegexConfig))
        Dim rc As RegexConfig
        Using fs As New FileStream(configFile, FileMode.Open, FileAccess.Read)
            Dim reader As XmlReader = XmlReader.Create(fs)
            rc = CType(xs.Deserialize(reader), RegexConfig)
        End Using

        ' Multiline lets ^ and $ anchor at line breaks within the whole file text rather than only
        ' at its start and end.
        _lineRegex = New Regex(rc.regex, RegexOptions.Multiline Or RegexOptions.Compiled)
        _fields = New List(Of Field)(rc.fields.field.Count + 2)

        Dim fnameField As New Field("Filename", FieldType.String, Nothing)
        fnameField.Value = "This Field object is a placeholder and should not be accessed by the code [See GetValue()]."
        _fields.Add(fnameField)

        Dim RecNumberField As New Field("RecordNumber", FieldType.Integer, Nothing)
        fnameField.Value = "This Field object is a placeholder and should not be accessed by the code [See GetValue()]."
        _fields.Add(RecNumberField)

        ' Configured fields follow Filename and RecordNumber, so the first one sits at index 2 and
        ' takes capture group 1.
        For Each fConfig As configFieldsField In rc.fields.field
            _fields.Add(New Field(fConfig.name.ToString(), fConfig.type, fConfig.format))
        Next
        ' FullRecord is added last, which is why the parse loop treats the final index as
        ' reserved.
        If _IncludeFullRecord Then
            Dim rawText As New Field("FullRecord", FieldType.String, Nothing)
            rawText.Value = ""
            _fields.Add(rawText)
        End If
    End Sub

    Public Function GetInputTypeCode() As String Implements ILogParserInputContext.GetInputTypeCode
        Throw New NotImplementedException()
    End Function


End Class
