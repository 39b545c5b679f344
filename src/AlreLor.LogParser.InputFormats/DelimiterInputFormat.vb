' Reads delimited text records from one or more streams and hands each raw line to an extractor
' that splits it by the configured delimiter. InitValueExtractor builds that extractor first, in
' one of three ways: from HeaderFields, from the first line found among the streams, or, with
' CombinedHeader, one extractor per stream keyed by stream name. GetEntries then reads the same
' streams again. Before each yield it switches the active per-stream extractor and updates the
' stream position properties, and it skips each stream's header record when the options say there
' is one.
Imports System.ComponentModel
Imports AlreLor.InputOutput
Imports AlreLor.InputOutput.ValueExtractors
Imports System.IO

Public Class DelimiterInputFormat
    Inherits MultiFileReaderInputContextBase

    Public Overrides Function GetInputTypeCode() As String
        Return "Delimiter"
    End Function
    ''' <summary>
    ''' Enumeration is lazy: no stream is opened until the caller first advances, and the lines come
    ''' straight from GetEntries.
    ''' </summary>
    Public Overrides Function GetEnumerator() As IEnumerator
        Return Me.GetEntries.GetEnumerator()
    End Function

    <Category("1. Parsing options")>
    <Description("Delimiter settings. Record lines are parsed using these settings.")>
    <TypeConverter("AlreLor.WinForms.PropertyGrid.PropertyHelper_CommandLineParamsTypeExpander, AlreLor.WinForms")>
    Public Property DelimiterOptions As DelimitedFieldsValueExtractor.Options = New DelimitedFieldsValueExtractor.Options

    <Category("1. Parsing options")>
    <Description("Set to empty to automatically try to detect headers from the file. Otherwise set the field names separated by custom delimiter or comma.")>
    <DefaultValue("")>
    Public Property HeaderFields As String = ""


    <Category("1. Parsing options")>
    <Description("Combine the header if set to true. The header fields will be created by merging the header of each input file. Missing header values will be empty (null). If set to false, all input files should have same structure.")>
    <DefaultValue(False)>
    Public Property CombinedHeader As Boolean = False

    <Category("1. Parsing options")>
    <Description("Replace field names and/or define field type by adding __DATETIME, __INTEGER or __REAL to the field name. Useful for combined headers of multiple files. Pattern ""(Fld1, Fld2) as NewName,..."". Example: (TimeGenerated [UTC],TimeGenerated) as Time__DATETIME, (Category) as Cat, (Total, TotalValues) as Total__INTEGER")>
    <DefaultValue("")>
    Public Property HeaderReplacements As String = ""

    Protected Overrides Sub InitValueExtractor()
        ' With combined headers every stream gets its own extractor, so the single-header search
        ' below is skipped.
        If Me.CombinedHeader Then
            Me.InitValueExtractorForAllHeaders()

            Return
        End If

        Dim opt As RecordTextReaderOptions = Me.TextRecordConfiguration

        Dim hdr As String = Nothing
        ' An explicit header wins; otherwise the first stream whose record reader returns a line
        ' supplies it, and empty streams are passed over.
        If Not String.IsNullOrWhiteSpace(Me.HeaderFields) Then
            hdr = Me.HeaderFields
        Else
            For Each item In StreamFactory.GetStreams(Me.From, Me.Recurse)
                Using rd = New AdvancedTextReader(item.Item2, Me.TextReaderOptions)
                    Using prd = New RecordTextReader(rd, opt)
                        Dim line As String = Nothing
                        line = prd.ReadLine()
                        If line Is Nothing Then Continue For
                        hdr = line
                        Exit For
                    End Using
                End Using
            Next
        End If

        ' A header without the configured delimiter is treated as comma separated: with ';' as
        ' delimiter, 'a,b,c' becomes 'a;b;c', so HeaderFields can be typed with commas whatever
        ' the delimiter.
        If Not String.IsNullOrEmpty(hdr) AndAlso Not DelimiterOptions.LineHasDelimiter(hdr) Then hdr = hdr.Replace(",", DelimiterOptions.GetDelimiterChar())

        ' If no header was found (HeaderFields blank and every stream empty), no extractor is
        ' assigned here.
        If Not String.IsNullOrEmpty(hdr) Then
            Dim vex = New DelimitedFieldsValueExtractor(Me.DelimiterOptions, hdr, Me.Culture, Me.HeaderReplacements)
            ' The reserved names are added before Init runs, so Init sees them.
            vex.ReservedFieldNames.AddRange({"RecordIndex", "FullRecord", "StreamRecordIndex", "StreamLineNumber", "StreamName"})
            vex.Init()
            Me.ValueExtractor = vex
        End If
    End Sub

    Protected Sub InitValueExtractorForAllHeaders()
        Dim opt As RecordTextReaderOptions = Me.TextRecordConfiguration

        Dim hdr As String = Nothing

        Dim vexs As New Dictionary(Of String, IValuesExtractor)

        ' Each stream's first non-blank record becomes its header; a stream that ends before one
        ' is found gets no extractor.
        For Each item In StreamFactory.GetStreams(Me.From, Me.Recurse)
            Using rd = New AdvancedTextReader(item.Item2, Me.TextReaderOptions)
                Using prd = New RecordTextReader(rd, opt)
                    Dim line As String = Nothing
                    Do
                        line = prd.ReadLine()
                        If line Is Nothing Then Continue For
                        hdr = line
                    Loop While String.IsNullOrWhiteSpace(hdr)

                    Dim vex = New DelimitedFieldsValueExtractor(Me.DelimiterOptions, hdr, Me.Culture, Me.HeaderReplacements)
                    vex.ReservedFieldNames.AddRange({"RecordIndex", "FullRecord", "StreamRecordIndex", "StreamLineNumber", "StreamName"})
                    vex.Init()
                    ' The key is the stream name, the same key GetEntries later passes to
                    ' SetActiveValueExtractor; a repeated name makes Add throw.
                    vexs.Add(item.Item1, vex)
                End Using
            End Using
        Next

        Dim combExtractor As New CombinedValueExtractor() With {
            .ValueExtractors = New Collections.Concurrent.ConcurrentDictionary(Of String, IValuesExtractor)(vexs)}

        combExtractor.Init()
        Me.ValueExtractor = combExtractor
    End Sub

    Protected Iterator Function GetEntries() As IEnumerable(Of String)
        Dim opt As RecordTextReaderOptions

        ' Without advanced configuration each line is one record, although header detection above
        ' always used TextRecordConfiguration.
        If Me.EnableAdvancedRecordConfiguration Then
            opt = Me.TextRecordConfiguration
        Else
            opt = New RecordTextReaderOptions()
            opt.RecordType = RecordTextReaderOptions.RecordTextReaderTypeEnum.SingleLineRecord
        End If

        ' Error budget shared by all streams: with ErrorsToIgonre = 3 the first two failing
        ' streams are skipped and the third rethrows; 0 or 1 rethrows on the first error.
        Dim errebuff As Integer = Me.ErrorsToIgonre

        For Each item As Tuple(Of String, Stream) In StreamFactory.GetStreams(Me.From, Me.Recurse)
            Try

                ' The stream name selects which header's field layout applies to this stream's
                ' lines.
                If TypeOf Me.ValueExtractor Is CombinedValueExtractor Then CType(Me.ValueExtractor, CombinedValueExtractor).SetActiveValueExtractor(item.Item1)
                Me.StreamLineNumber = 0
                Me.CurrentStreamName = item.Item1
                Me.StreamRecordIndex = 0
                Using sr = New AdvancedTextReader(item.Item2, Me.TextReaderOptions)
                    Using rd = New RecordTextReader(sr, opt)
                        Dim line As String = Nothing
                        Do
                            line = rd.ReadLine()
                            If line Is Nothing Then Exit Do
                            ' Record 1 of each stream is its header and is not yielded.
                            If Me.DelimiterOptions.HasHeaderRow AndAlso rd.CurrentRecordNumber = 1 Then Continue Do
                            Me.StreamLineNumber = rd.CurrentLineNumber
                            ' Counts data records only: with a header row, record 2 becomes
                            ' StreamRecordIndex 1.
                            Me.StreamRecordIndex = rd.CurrentRecordNumber - If(Me.DelimiterOptions.HasHeaderRow, 1, 0)
                            Me.FullRecord = line
                            Yield line
                        Loop
                    End Using
                End Using
            Catch ex As Exception
                ' A failure ends the current stream, so its remaining lines are not read, and the
                ' next stream starts if the budget allows.
                errebuff = errebuff - 1
                If errebuff <= 0 Then Throw
            End Try
        Next
    End Function
End Class
