' Reads text records from the streams StreamFactory supplies and turns them into rows:
' TextWordInputFormat emits one row per word found in each record, and TextLineInputFormat emits
' one row per record. Both put their own field at index 0 and pass higher indexes, shifted down by
' one, to the base class. Each enumeration walks the streams in order and resets the per-stream
' position state. It reads records through an AdvancedTextReader wrapped by a RecordTextReader and
' sets FullRecord before each yield, so field lookups see the current record. Failing streams are
' counted against ErrorsToIgonre, and the last allowed failure is rethrown.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Text

Imports AlreLor.ApplicationBuildingBlocks.Configuration
Imports AlreLor.InputOutput
Imports AlreLor.ApplicationBuildingBlocks.Events
Imports System.Collections.Concurrent


''' <summary>
''' The constructor sets IncludeFullRecord to True, while TextLineInputFormat sets it to False and
''' returns the record as its own field.
''' </summary>
Public Class TextWordInputFormat
	Inherits MultiFileReaderInputContextBase



    ''' <summary>
    ''' Number of fields this format adds ahead of the base fields; GetFieldCountImplementation adds
    ''' it to the base count.
    ''' </summary>
    Private Const c_FieldsCount As Integer = 1

    Sub New()
        IncludeFullRecord = True
    End Sub

    Public Overrides Function GetInputTypeCode() As String
        Return "TextWord"
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return GetEntries().GetEnumerator()
    End Function


    Protected Overrides Function GetFieldCountImplementation() As Integer
        Return c_FieldsCount + MyBase.GetFieldCountImplementation()
    End Function

    ''' <summary>
    ''' Index 0 is the Word field; any other index goes to the base with one subtracted, so index 3
    ''' here reads base index 2.
    ''' </summary>
    Protected Overrides Function GetFieldTypeImplementation(index As Integer) As Integer
        If index = 0 Then
            Return FieldType.String
        Else
            Return MyBase.GetFieldTypeImplementation(index - 1)
        End If
    End Function

    Protected Overrides Function GetFieldNameImplementation(index As Integer) As String
        If index = 0 Then
            Return "Word"
        Else
            Return MyBase.GetFieldNameImplementation(index - 1)
        End If
    End Function

    Protected Overrides Function GetValueImplementation(index As Integer) As Object
        If index = 0 Then
            ' The null-conditional returns Nothing instead of failing when CurrentObject is
            ' Nothing.
            Return CurrentObject?.ToString()
        Else
            Return MyBase.GetValueImplementation(index - 1)
        End If
    End Function

    Protected Overrides Sub InitValueExtractor()
        ValueExtractor = Nothing
    End Sub

    ''' <summary>
    ''' Yields every word of every record, one at a time; as an iterator, reading starts only when
    ''' enumeration does and pauses at each Yield.
    ''' </summary>
    Protected Iterator Function GetEntries() As IEnumerable(Of String)
        Dim recordOptions As RecordTextReaderOptions
        ' Without advanced record configuration, each physical line is one record.
        If EnableAdvancedRecordConfiguration Then
            recordOptions = TextRecordConfiguration
        Else
            recordOptions = New RecordTextReaderOptions
            recordOptions.RecordType = InputOutput.RecordTextReaderOptions.RecordTextReaderTypeEnum.SingleLineRecord
        End If

        ' Countdown of tolerated stream failures: with ErrorsToIgonre = 3, the first two failing
        ' streams are skipped and the third rethrows; with 0 or 1, the first failure rethrows.
        Dim errorCount As Integer = ErrorsToIgonre
        ' A word is a run of one or more ASCII letters, digits or underscores, so "foo-bar 42"
        ' yields "foo", "bar" and "42"; a record with no such run yields nothing but still
        ' advances the line counters.
        Dim wordRegex As New RegularExpressions.Regex("[A-Za-z0-9_]{1,}", RegularExpressions.RegexOptions.Compiled)
        For Each entry In StreamFactory.GetStreams(From, Recurse)
            Try
                ' Position state is reset for each stream, so line and record numbers restart at
                ' zero for each one.
                StreamLineNumber = 0
                CurrentStreamName = entry.Item1

                StreamRecordIndex = 0
                Using entry.Item2
                Using reader As New AdvancedTextReader(entry.Item2, TextReaderOptions)
                    Using recordReader As New RecordTextReader(reader, recordOptions)
                        Dim record As String = Nothing
                        Do
                            record = recordReader.ReadLine
                            If record Is Nothing Then
                                Exit Do
                            End If
                            Dim matches As RegularExpressions.MatchCollection = wordRegex.Matches(record)

                            StreamLineNumber = recordReader.CurrentLineNumber
                            StreamRecordIndex = recordReader.CurrentRecordNumber

                            For Each item As RegularExpressions.Match In matches
                                ' FullRecord is set before every Yield, so each word is paired
                                ' with the record it came from.
                                FullRecord = record
                                Dim m_Word = item.Value
                                Yield m_Word
                            Next
                        Loop
                    End Using
                End Using
                End Using
            Catch ex As Exception
                ' A failure ends the current stream; words already yielded from it stay yielded,
                ' and enumeration moves on to the next stream if the countdown allows.
                errorCount -= 1
                If errorCount <= 0 Then
                    Throw
                End If
            End Try
        Next
    End Function

End Class


Public Class TextLineInputFormat
    Inherits MultiFileReaderInputContextBase


    Private Const c_FieldsCount As Integer = 1


    Sub New()
        ' Index 0 already returns FullRecord, so the record is not added again as a separate
        ' full-record field.
        ExtendedFileds = False
        IncludeFullRecord = False
    End Sub

    Public Overrides Function GetInputTypeCode() As String
        Return "TextLine"
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return GetEntries().GetEnumerator()
    End Function

    Protected Overrides Function GetFieldCountImplementation() As Integer
        Return c_FieldsCount + MyBase.GetFieldCountImplementation()
    End Function

    Protected Overrides Function GetFieldTypeImplementation(index As Integer) As Integer
        If index = 0 Then
            Return FieldType.String
        Else
            Return MyBase.GetFieldTypeImplementation(index - 1)
        End If
    End Function

    Protected Overrides Function GetFieldNameImplementation(index As Integer) As String
        If index = 0 Then
            Return "Text"
        Else
            Return MyBase.GetFieldNameImplementation(index - 1)
        End If
    End Function

    Protected Overrides Function GetValueImplementation(index As Integer) As Object
        If index = 0 Then
            ' The row value is the record stored by GetEntries, not the yielded item, which is an
            ' empty string.
            Return FullRecord
        Else
            Return MyBase.GetValueImplementation(index - 1)
        End If
    End Function


    Protected Overrides Sub InitValueExtractor()
        ValueExtractor = Nothing
    End Sub

    ''' <summary>
    ''' Yields one row per record, using the same stream walk and failure countdown as the word
    ''' format.
    ''' </summary>
    Protected Iterator Function GetEntries() As IEnumerable(Of String)
        Dim recordOptions As RecordTextReaderOptions
        If EnableAdvancedRecordConfiguration Then
            recordOptions = TextRecordConfiguration
        Else
            recordOptions = New RecordTextReaderOptions
            recordOptions.RecordType = InputOutput.RecordTextReaderOptions.RecordTextReaderTypeEnum.SingleLineRecord
        End If

        Dim errorCount As Integer = ErrorsToIgonre
        For Each entry In StreamFactory.GetStreams(From, Recurse)
            ' The stream is disposed by this outer Using, so it is closed both on success and on
            ' the handled failure path.
            Using entry.Item2
                Try
                    StreamLineNumber = 0
                    CurrentStreamName = entry.Item1
                    StreamRecordIndex = 0

                    Using reader As New AdvancedTextReader(entry.Item2, TextReaderOptions)
                        Using recordReader As New RecordTextReader(reader, recordOptions)
                            Dim record As String = Nothing
                            Do
                                record = recordReader.ReadLine
                                If record Is Nothing Then
                                    Exit Do
                                End If
                                StreamLineNumber = recordReader.CurrentLineNumber
                                StreamRecordIndex = recordReader.CurrentRecordNumber
                                FullRecord = record
                                Dim m_Text As String = ""
                                ' An empty string is yielded because GetValueImplementation reads
                                ' FullRecord rather than the enumerated item.
                                Yield m_Text
                            Loop
                        End Using
                    End Using
                    Continue For
                Catch ex As Exception
                    errorCount -= 1
                    If errorCount <= 0 Then
                        Throw
                    End If
                End Try
            End Using
        Next
    End Function

    ''' <summary>
    ''' Reads records on a background task and yields them on the caller's thread through a bounded
    ''' queue, so reading overlaps with processing.
    ''' </summary>
    Protected Iterator Function GetEntriesMultithreardBlockingCollection() As IEnumerable(Of String)
        Dim recordOptions As RecordTextReaderOptions
        If EnableAdvancedRecordConfiguration Then
            recordOptions = TextRecordConfiguration
        Else
            recordOptions = New RecordTextReaderOptions
            recordOptions.RecordType = InputOutput.RecordTextReaderOptions.RecordTextReaderTypeEnum.SingleLineRecord
        End If

        Dim errorCount As Integer = ErrorsToIgonre

        ' Capacity 100000 bounds memory: Add blocks the producer while that many records wait
        ' unconsumed.
        Dim lineBuffer As New BlockingCollection(Of String)(100000)
        ' errorCount is captured by the lambda and changed only on the producer task.
        Dim producer = Threading.Tasks.Task.Run(Sub()
                                     Try
                                     For Each entry In StreamFactory.GetStreams(From, Recurse)
                                         Using entry.Item2
                                             Try
                                                 Using reader As New AdvancedTextReader(entry.Item2, TextReaderOptions)
                                                     Using recordReader As New RecordTextReader(reader, recordOptions)
                                                         Dim record As String = Nothing
                                                         Do
                                                             record = recordReader.ReadLine
                                                             If record Is Nothing Then
                                                                 Exit Do
                                                             End If
                                                             ' Records are queued in read order, and a single
                                                             ' consumer preserves that order.
                                                             lineBuffer.Add(record)
                                                         Loop
                                                     End Using
                                                 End Using
                                                 Continue For
                                             Catch ex As Exception
                                                 errorCount -= 1
                                                 If errorCount <= 0 Then
                                                     ' Adding is completed here and in the Finally below,
                                                     ' and the exception is rethrown to the consumer once
                                                     ' the records end.
                                                     lineBuffer.CompleteAdding()
                                                     Throw
                                                 End If
                                             End Try
                                         End Using
                                     Next
                                     Finally
                                     ' Ends the consumer loop once every stream has been read or reading fails.
                                     lineBuffer.CompleteAdding()
                                     End Try
                                 End Sub)


        ' GetConsumingEnumerable blocks while the queue is empty and ends once CompleteAdding has
        ' been called and the queue is drained.
        For Each record As String In lineBuffer.GetConsumingEnumerable()
            ' Only FullRecord is set here; this method does not update the stream name or the line
            ' and record numbers.
            FullRecord = record
            Dim m_Text As String = record
            Yield m_Text
        Next
        ' Waits for the producer and rethrows any exception it ended with, after every record
        ' queued before the failure has been yielded.
        producer.GetAwaiter().GetResult()
    End Function

End Class
