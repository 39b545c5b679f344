' Extends the enumerable input context by appending optional extra output fields after the base
' fields. The extras are stream record index, line number, stream name and the full record text.
' OpenInputImplementation resets the per-stream state, works out how many extras apply from
' ExtendedFileds and IncludeFullRecord, and installs the derived class's enumerator as the record
' source. The field-name, field-type and value overrides send indexes below the base count to the
' base class and map the rest onto the extra fields. Several properties are property-grid
' shortcuts that read and write TextRecordConfiguration and TextReaderOptions rather than storing
' values of their own.
Imports System.ComponentModel
Imports AlreLor.InputOutput
Imports AlreLor.LogParser.InputFormats.Helpers
Imports LogParser
''' <summary>
''' InputFormat for matching and extracting values of multiple file format in a single pass
''' </summary>
Partial Public MustInherit Class MultiFileReaderInputContextBase
    Inherits EnumerableInputContext

    Public MustOverride Function GetEnumerator() As System.Collections.IEnumerator

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Values exposed as the extra output fields. GetValueImplementation returns whatever these
    ''' hold at the moment LogParser asks for the field.
    ''' </summary>
    Protected StreamLineNumber As Int64 = 0
    Protected CurrentStreamName As String = Nothing
    Protected StreamRecordIndex As Int64 = 0
    Protected FullRecord As String = Nothing

    <System.ComponentModel.Description("Converts the string representation of a numbers and date and time by using culture-specific format information (ex. en-US). If empty, current UI culture is used.")>
    <System.ComponentModel.DefaultValue("")>
    <System.ComponentModel.Category("2. Record fields")>
    Public Property Culture As String = ""

    <System.ComponentModel.Description("Adds text field to the output with the full text of the record.")>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Category("2. Record fields")>
    Public Property IncludeFullRecord As Boolean = False

    <System.ComponentModel.DisplayName("Text record begins with")>
    <Category("3. Text reader and record configuration")>
    <Description("Start multi-line text record if the line begins with this string. Use this as a shortcut for configuring Text Record Configuration which has more text record features. Empty string will read each line as one text record.")>
    <YAXLib.YAXDontSerialize>
    Public Property RecordBeginsWith() As String
        Get
            ' Reports the header string only when advanced record configuration is on and the
            ' header is a regular-expression match. Any other configuration reads back as Nothing.
            If Me.EnableAdvancedRecordConfiguration AndAlso Me.TextRecordConfiguration.RecordHeader.MatchingType = AlreLor.InputOutput.StringMatchingConfiguration.MatchingCondition.MatchRegularExpression Then
                Return Me.TextRecordConfiguration.RecordHeader.MatchingString
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            ' A non-blank value switches to multi-line records that start at lines matching the
            ' value as a regular expression, and turns advanced record configuration on.
            If Not String.IsNullOrWhiteSpace(value) Then

                Me.TextRecordConfiguration.RecordHeader.MatchingType = AlreLor.InputOutput.StringMatchingConfiguration.MatchingCondition.MatchRegularExpression
                Me.TextRecordConfiguration.RecordHeader.MatchingString = value
                Me.TextRecordConfiguration.RecordType = RecordTextReaderOptions.RecordTextReaderTypeEnum.MultiLineRecord
                Me.EnableAdvancedRecordConfiguration = True
            Else

                ' A blank value undoes the shortcut only if a non-empty regex header is currently
                ' active. Advanced setups that use other matching types are left alone.
                If Me.EnableAdvancedRecordConfiguration AndAlso Me.TextRecordConfiguration.RecordHeader.MatchingType = AlreLor.InputOutput.StringMatchingConfiguration.MatchingCondition.MatchRegularExpression AndAlso Me.TextRecordConfiguration.RecordHeader.MatchingString <> "" Then

                    Me.TextRecordConfiguration.RecordHeader.MatchingType = AlreLor.InputOutput.StringMatchingConfiguration.MatchingCondition.None
                    Me.TextRecordConfiguration.RecordHeader.MatchingString = ""
                    Me.TextRecordConfiguration.RecordType = RecordTextReaderOptions.RecordTextReaderTypeEnum.SingleLineRecord
                    Me.EnableAdvancedRecordConfiguration = False
                End If
            End If
        End Set

    End Property

    <System.ComponentModel.DisplayName("Start of line comment")>
    <Category("3. Text reader and record configuration")>
    <Description("Ignore each line that starts with this string (ex. REM in Basic or # in W3C logs). More comment options available in the Advanced Text Reader Configuration property.")>
    <System.ComponentModel.DefaultValue("")>
    <YAXLib.YAXDontSerialize>
    Public Property StartOfLineComment() As String
        Get
            ' Reads back as Nothing while advanced record configuration is off, even if
            ' TextReaderOptions still holds a comment prefix.
            If EnableAdvancedRecordConfiguration Then
                Return TextReaderOptions.StartOfLineComment
            Else
                Return Nothing
            End If

        End Get
        Set(value As String)
            ' Any assignment, including an empty string, turns advanced record configuration on.
            TextReaderOptions.StartOfLineComment = value
            EnableAdvancedRecordConfiguration = True
        End Set
    End Property

    <System.ComponentModel.Description("Maximum number of subdirectory recursion level for file streams. 0 disables subdirectory recursion; -1 enables unlimited recursion.")>
    <System.ComponentModel.DefaultValue(0)>
    <System.ComponentModel.Category("3. Text reader and record configuration")>
    Public Property Recurse As Integer = 0

    <Category("3. Text reader and record configuration")>
    <Description("Advanced text reader configuration. In most cases you won't need this. Some of these settings can decrease performance on huge files.")>
    <DisplayName("Advanced Text Reader Configuration")>
    <DefaultValue("Advanced Text Reader Configuration")>
    <TypeConverter("AlreLor.WinForms.PropertyGrid.PropertyHelper_CommandLineParamsTypeExpander, AlreLor.WinForms")>
    Public Property TextReaderOptions As New AdvancedTextReaderOptions

    <Category("3. Text reader and record configuration")>
    <Description("If not enabled, advanced record reader configuration will be ignored. Text files will be read in multi-line record mode. Each record will be separated by the lines that match the fields RegEx.")>
    <DisplayName("Enable Advanced Record Configuration")>
    <DefaultValue(False)>
    Public Property EnableAdvancedRecordConfiguration As Boolean = False

    <TypeConverter("AlreLor.WinForms.PropertyGrid.PropertyHelper_CommandLineParamsTypeExpander, AlreLor.WinForms")>
    <Category("3. Text reader and record configuration")>
    <Description("Advanced record reader configuration to combine multiple lines in one record and then parse the record. In most cases you won't need this but for complex file formats it can be very powerful.")>
    <DisplayName("Advanced Record Configuration")>
    <DefaultValue("Advanced Reader Configuration")>
    Public Property TextRecordConfiguration As New RecordTextReaderOptions

    ''' <summary>
    ''' Count of extra fields after the base fields. It is 0, 1 (FullRecord only), 3 (stream index,
    ''' line number, name) or 4 (all of them), recomputed on each open.
    ''' </summary>
    Private m_AdditionalFields As Integer = 0

    Protected Overrides Sub OpenInputImplementation(from As String)

        Me.StreamLineNumber = 0
        Me.StreamRecordIndex = 0
        Me.CurrentStreamName = Nothing
        Me.FullRecord = Nothing
        m_AdditionalFields = 0

        ' ExtendedFileds adds the three stream fields, and IncludeFullRecord adds FullRecord after
        ' them.
        If Me.ExtendedFileds Then
            m_AdditionalFields += 3
        End If

        If Me.IncludeFullRecord Then
            m_AdditionalFields += 1
        End If

        ' Records are read from this enumerator, which the derived class supplies through
        ' GetEnumerator.
        Me.Items = Me.GetEnumerator()
    End Sub

    Protected Overrides Function GetFieldCountImplementation() As Integer
        ' Extras are counted on top of the base class's fields, so base field indexes stay
        ' unchanged.
        Return m_AdditionalFields + MyBase.GetFieldCountImplementation()
    End Function

    Protected Overrides Function GetFieldNameImplementation(index As Integer) As String
        Dim c As Integer = MyBase.GetFieldCountImplementation()
        If index < c Then
            Return MyBase.GetFieldNameImplementation(index)
        Else
            ' With exactly one extra field it can only be FullRecord, so it sits right after the
            ' base fields. Otherwise offsets 0 to 3 follow a fixed order. For example, 5 base
            ' fields with both options give 9 fields, and index 8 is offset 3, which is
            ' FullRecord.
            If m_AdditionalFields = 1 Then
                Return "FullRecord"
            Else
                Select Case index - c
                    Case 0
                        Return "StreamRecordIndex"
                    Case 1
                        Return "StreamLineNumber"
                    Case 2
                        Return "StreamName"
                    Case 3
                        Return "FullRecord"
                    Case Else
                        Throw New IndexOutOfRangeException(String.Format("Index {0} is out of range of collection with {1} elements.", index, c))
                End Select

            End If

        End If
    End Function

    Protected Overrides Function GetFieldTypeImplementation(index As Integer) As Integer
        Dim c As Integer = MyBase.GetFieldCountImplementation()
        If index < c Then
            Return MyBase.GetFieldTypeImplementation(index)
        Else
            ' FullRecord is a string. In the three- and four-field layouts the stream index and
            ' line number are Integer, and the name and full record are String.
            If m_AdditionalFields = 1 Then
                Return FieldType.String
            End If

            Select Case index - c
                Case 0
                    Return FieldType.Integer
                Case 1
                    Return FieldType.Integer
                Case 2
                    Return FieldType.String
                Case 3
                    Return FieldType.String
                Case Else
                    Throw New IndexOutOfRangeException(String.Format("Index {0} is out of range of collection with {1} elements.", index, c))
            End Select
        End If
    End Function

    Protected Overrides Function GetValueImplementation(index As Integer) As Object
        Try
            Dim c As Integer = MyBase.GetFieldCountImplementation()
            If index < c Then
                Return MyBase.GetValueImplementation(index)
            End If

            ' Uses the same offset layout as GetFieldNameImplementation, so names, types and
            ' values line up for every extra field.
            If m_AdditionalFields = 1 Then
                Return Me.FullRecord
            End If

            Select Case index - c
                Case 0
                    Return Me.StreamRecordIndex
                Case 1
                    Return Me.StreamLineNumber
                Case 2
                    Return Me.CurrentStreamName
                Case 3
                    Return Me.FullRecord
                Case Else
                    Throw New IndexOutOfRangeException(String.Format("GetValue index {0} is out of range", index))
            End Select
        Catch ex As Exception
            ' Any failure, including an out-of-range index, reaches LogParser wrapped as a plugin
            ' exception.
            Throw New LogparserCustomPluginException(ex)
        End Try
    End Function
End Class
