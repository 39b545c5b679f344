' Reads text logs as records whose boundaries are found by a GROK-capable regular expression, and
' pairs them with a RegExValueExtractor built from the same LineRegExConfiguration. GetEnumerator
' drives GetEntries, which opens each stream from StreamFactory, wraps it in AdvancedTextReader
' and RecordTextReader, and yields one string per record. Before each yield it updates the
' base-class position state: stream name, line number, record index and FullRecord. A consumer
' therefore sees state that matches the record it is handling only while that record is current.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports AlreLor.InputOutput
Imports AlreLor.InputOutput.Filters
Imports AlreLor.InputOutput.ValueExtractors
Imports AlreLor.PluginSystem
Imports AlreLor.Utils
Imports YAXLib
Public Class GrokRecrodInputFormat
    Inherits MultiFileReaderInputContextBase

    ''' <summary>
    ''' Reads and writes only the pattern held inside LineRegExConfiguration. It is excluded from
    ''' YAX serialization because that configuration object already carries the same value.
    ''' </summary>
    <Category("1. Regular Expression parsing configuration")>
    <Description("Regular expression pattern to parse the text record and extract fields. Each RegEx group is a field in the result set. Supports GROK syntax. Lines that do not match regular expression will be added as new lines to a multi-line record. For additional RegEx settings take a look at Regular Expression Configuration options.")>
    <DisplayName("Regular Expression Pattern")>
    <Editor("AlreLor.WinForms.PropertyGrid.PropertyHelper_MultilineTextBox, AlreLor.WinForms", GetType(System.Drawing.Design.UITypeEditor))>
    <DefaultValue("")>
    <YAXLib.YAXDontSerialize>
    Public Property RegularExpression As String
        Get
            Return LineRegExConfiguration.RegExPattern
        End Get
        Set(value As String)
            LineRegExConfiguration.RegExPattern = value
        End Set
    End Property

    ''' <summary>
    ''' In the default (non-advanced) mode this pattern is also the record-header test in
    ''' GetEntries, so a line must match it to start a new record.
    ''' </summary>
    <Category("1. Regular Expression parsing configuration")>
    <DisplayName("RegEx Configuration")>
    <Description("Use this regular expression configuration to extract the fields from each record. Supports GROK syntax. A record can span trough multiple lines if the RegEx does not match the text (like in NLog, lo4net/log4j and similar logs). Advanced record options can be set if records need to be extracted different way and later parsed with this RegEx/GROK")>
    <Editor("AlreLor.WinForms.RegExBuilder.PropertyGridEditor_RegularExpressionConfigurationBuilder, AlreLor.RegExBuilder", GetType(System.Drawing.Design.UITypeEditor))>
    Public Property LineRegExConfiguration As New AlreLor.TextUtils.GrokRegExConfiguration() With {.RegExPattern = "^%{TIMESTAMP_ISO8601:datetime_TIME}\s+%{INT:timestamp_INT}\s+\[%{INT:thread_INT}\]\s+(?<level>\w+)\s+(?<logger>\w+)\s+(?<ndc>.+?)\s-\s(?<Message>.*?)$(?<Data>.*)"}

    ''' <summary>
    ''' Field initializers run before this body, so the extractor is built from the default
    ''' LineRegExConfiguration and the current Culture.
    ''' </summary>
    Public Sub New()
        InitValueExtractor()
    End Sub
    Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
        Return GetEntries.GetEnumerator()
    End Function

    Public Overrides Function GetInputTypeCode() As String
        Return "RegEx"
    End Function

    ''' <summary>
    ''' Init is called through the IValuesExtractor interface before assignment, so ValueExtractor
    ''' is set only after Init has returned.
    ''' </summary>
    Protected Overrides Sub InitValueExtractor()
        Dim extractor As New RegExValueExtractor(Me.LineRegExConfiguration, Me.Culture)
        CType(extractor, IValuesExtractor).Init()
        Me.ValueExtractor = extractor
    End Sub
    ''' <summary>
    ''' Each yielded string is one whole record, which may span several physical lines; field
    ''' extraction is left to ValueExtractor.
    ''' </summary>
    Protected Iterator Function GetEntries() As IEnumerable(Of String)
        Dim recordOptions As RecordTextReaderOptions
        ' Advanced mode uses TextRecordConfiguration as is. Otherwise each line matching
        ' LineRegExConfiguration starts a multi-line record, and lines that do not match become
        ' continuation lines of the current record.
        If EnableAdvancedRecordConfiguration Then
            recordOptions = TextRecordConfiguration
        Else
            recordOptions = New RecordTextReaderOptions
            recordOptions.RecordType = RecordTextReaderOptions.RecordTextReaderTypeEnum.MultiLineRecord
            recordOptions.RecordHeader.MatchingType = StringMatchingConfiguration.MatchingCondition.MatchRegularExpression
            recordOptions.RecordHeader.RegExConfiguration = Me.LineRegExConfiguration

        End If
        ' ErrCnt is one budget per enumeration, shared by all streams; each failing stream spends
        ' one and the exception is rethrown when it reaches zero. With ErrorsToIgonre = 2 the
        ' first failing stream is skipped (ErrCnt 1) and the second rethrows (ErrCnt 0); with 0 or
        ' less the first failure rethrows.
        Dim ErrCnt = ErrorsToIgonre
        For Each s In StreamFactory.GetStreams(From, Recurse)
            Try
                ' Reset before the readers are opened, so a failure while opening reports the new
                ' stream name with zeroed counters.
                StreamLineNumber = 0
                CurrentStreamName = s.Item1
                StreamRecordIndex = 0
                Using parser As New AdvancedTextReader(s.Item2, TextReaderOptions),
                reader As New RecordTextReader(parser, recordOptions)
                    Dim line As String = Nothing
                    While True
                        line = reader.ReadLine
                        If line Is Nothing Then Exit While
                        ' Position and FullRecord are set before Yield so that, while the consumer
                        ' handles this record, the shared state describes it rather than the
                        ' previous one.
                        Me.StreamLineNumber = reader.CurrentLineNumber
                        Me.StreamRecordIndex = reader.CurrentRecordNumber
                        Me.FullRecord = line
                        Yield line
                    End While

                End Using
            Catch ex As Exception
                ' A failure mid-stream abandons the rest of that stream; records already yielded
                ' stay delivered and enumeration goes on with the next stream.
                ErrCnt -= 1
                If ErrCnt <= 0 Then Throw
            End Try

        Next
    End Function

End Class
