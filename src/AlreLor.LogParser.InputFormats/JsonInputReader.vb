' Reads JSON logs and yields each record as a JsonLogEntry, a dictionary from property names to
' values. GetEnumerator picks a reader by Flatten: GetEntries deserializes each whole JSON object
' as one record, while GetEntriesFlatten walks tokens and builds one flat dictionary per record
' keyed by JSON path. Both loop over StreamFactory streams with SupportMultipleContent, so
' concatenated or newline-delimited objects are read in sequence. Both set the base-class stream
' name, line number and record index before each yield. InitValueExtractor repeats the matching
' walk but stops at the first record and builds a DictionaryExtractor from it.
Imports System.IO
Imports AlreLor.InputOutput
Imports AlreLor.InputOutput.ValueExtractors
Imports AlreLor.PluginSystem
Imports Newtonsoft.Json
Public Class JsonInputReader
    Inherits MultiFileReaderInputContextBase

    ''' <summary>
    ''' A plain string-keyed dictionary, so Newtonsoft can deserialize any JSON object into it and
    ''' the flattening readers can add path keys freely.
    ''' </summary>
    Public Class JsonLogEntry
        Inherits Dictionary(Of String, Object)
    End Class


    ''' <summary>
    ''' Used by the non-flattening readers. Once a property with exactly this name is seen, the flag
    ''' stays set, so every later object in that stream is a record. For
    ''' {"meta":{...},"entries":[{...},{...}]} with "entries", meta is skipped and each array
    ''' element becomes a record.
    ''' </summary>
    Public Property JsonPropertyToRead As String = Nothing

    Private Property Flatten As Boolean = False

    ''' <summary>
    ''' Matched as a regular expression against reader.Path at each EndObject to find a record's
    ''' end. It is also compared for exact equality with property names to reset the nesting budget.
    ''' </summary>
    Private Property PathEndToFlatten As String = ""

    ''' <summary>
    ''' Number of nested objects a flattening reader descends into per record before treating a
    ''' nested object as one opaque value.
    ''' </summary>
    Private Property MaxLevelToFlatten As Integer = 20

    Public Sub New()
        IncludeFullRecord = False
    End Sub

    Protected Overrides Sub OpenInputImplementation(from As String)
        MyBase.OpenInputImplementation(from)
    End Sub

    ''' <summary>
    ''' Starts with an extractor over no fields, which stays in place if no stream holds an object.
    ''' Otherwise it is replaced by one built from the first record found, and reading stops there.
    ''' This walk moves the shared stream position state, which the enumerators reset per stream.
    ''' </summary>
    Protected Overrides Sub InitValueExtractor()
        If Flatten Then
            InitValueExtractorFlatten()
            Exit Sub
        End If

        Me.ValueExtractor = New DictionaryExtractor(New String() {})

        Dim json As New Newtonsoft.Json.JsonSerializer()
        For Each Str As Tuple(Of String, Stream) In StreamFactory.GetStreams(From, Recurse)
            StreamLineNumber = 0
            CurrentStreamName = Str.Item1
            StreamRecordIndex = 0
            Using st = New AdvancedTextReader(Str.Item2, TextReaderOptions), reader = New Newtonsoft.Json.JsonTextReader(st) With {.SupportMultipleContent = True}

                Dim propertyFound As Boolean = String.IsNullOrEmpty(JsonPropertyToRead)
                While reader.Read()
                    If Not propertyFound AndAlso Not (reader.TokenType = JsonToken.PropertyName AndAlso reader.Value = JsonPropertyToRead) Then Continue While
                    propertyFound = True

                    If reader.TokenType <> JsonToken.StartObject Then Continue While
                    StreamLineNumber = reader.LineNumber
                    StreamRecordIndex += 1

                    ' Deserialize consumes the whole object with its nested objects, so their
                    ' inner StartObject tokens are never taken as separate records.
                    Dim Line = json.Deserialize(Of JsonLogEntry)(reader)
                    Me.ValueExtractor = New DictionaryExtractor(Line)
                    Exit Sub

                End While

            End Using
        Next
    End Sub
    ''' <summary>
    ''' Follows GetEntriesFlatten's token walk but records only keys, each with a Nothing value, and
    ''' stops at the first record boundary. Each stream that ends without a boundary rebuilds the
    ''' extractor from that stream's keys.
    ''' </summary>
    Protected Sub InitValueExtractorFlatten()

        Me.ValueExtractor = New DictionaryExtractor(New String() {})

        Dim json As New Newtonsoft.Json.JsonSerializer()
        For Each Str As Tuple(Of String, Stream) In StreamFactory.GetStreams(From, Recurse)
            StreamLineNumber = 0
            CurrentStreamName = Str.Item1
            StreamRecordIndex = 0

            Dim logEntry As New JsonLogEntry
            Using st = New AdvancedTextReader(Str.Item2, TextReaderOptions), reader = New Newtonsoft.Json.JsonTextReader(st) With {.SupportMultipleContent = True}

                Dim propertyFound As Boolean = String.IsNullOrEmpty(JsonPropertyToRead)
                Dim logEntryNested As New JsonLogEntry
                Dim PropertyName As String
                Dim nestingCounter As Integer = MaxLevelToFlatten
                While reader.Read()
                    PropertyName = reader.Path
                    ' Indices followed by a dot are removed: items[0].name and items[1].name both
                    ' become items.name.
                    PropertyName = System.Text.RegularExpressions.Regex.Replace(PropertyName, "\[\d+\]\.", ".")


                    If reader.TokenType = JsonToken.PropertyName Then
                        If CStr(reader.Value) = PathEndToFlatten Then
                            logEntryNested = New JsonLogEntry
                            nestingCounter = MaxLevelToFlatten
                        End If
                        Try
                            If Not reader.Read() Then
                                Exit While
                            End If

                            ' Entering a nested object spends one unit of the budget; its
                            ' properties are then visited under dotted path keys.
                            If reader.TokenType = JsonToken.StartObject AndAlso nestingCounter > 0 Then
                                nestingCounter -= 1
                                Continue While
                            End If
                        Catch ex As JsonException
                            If ErrorsToIgonre > 0 Then
                            ElseIf Debugger.IsAttached Then

                            End If
                        End Try

                        logEntry(PropertyName) = Nothing

                    End If

                    If reader.TokenType = JsonToken.EndObject Then
                        If nestingCounter > 0 AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(reader.Path, PathEndToFlatten, System.Text.RegularExpressions.RegexOptions.IgnorePatternWhitespace Or System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline) Then Continue While


                        StreamLineNumber = reader.LineNumber
                        StreamRecordIndex += 1


                        Me.ValueExtractor = New DictionaryExtractor(logEntry)
                        Exit Sub

                    End If


                End While

            End Using
            Me.ValueExtractor = New DictionaryExtractor(logEntry)

        Next
    End Sub

    Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
        If Flatten Then
            Return GetEntriesFlatten.GetEnumerator()
        Else
            Return GetEntries.GetEnumerator()
        End If

    End Function

    Public Overrides Function GetInputTypeCode() As String
        Return "JsonLog"
    End Function

    ''' <summary>
    ''' The line number recorded is that of the object's opening brace, taken before Deserialize
    ''' advances the reader.
    ''' </summary>
    Protected Iterator Function GetEntries() As IEnumerable(Of JsonLogEntry)

        Dim json As New Newtonsoft.Json.JsonSerializer()
        For Each Str As Tuple(Of String, Stream) In StreamFactory.GetStreams(From, Recurse)
            StreamLineNumber = 0
            CurrentStreamName = Str.Item1
            StreamRecordIndex = 0
            Using st = New AdvancedTextReader(Str.Item2, TextReaderOptions), reader = New Newtonsoft.Json.JsonTextReader(st) With {.SupportMultipleContent = True}

                Dim propertyFound As Boolean = String.IsNullOrEmpty(JsonPropertyToRead)
                While reader.Read()
                    If Not propertyFound AndAlso Not (reader.TokenType = JsonToken.PropertyName AndAlso reader.Value = JsonPropertyToRead) Then Continue While
                    propertyFound = True

                    If reader.TokenType <> JsonToken.StartObject Then Continue While
                    StreamLineNumber = reader.LineNumber
                    StreamRecordIndex += 1

                    Yield json.Deserialize(Of JsonLogEntry)(reader)


                End While

            End Using
        Next
    End Function


    ''' <summary>
    ''' One dictionary collects the keys of all nesting levels until a record boundary is reached. A
    ''' boundary is an EndObject whose path matches PathEndToFlatten, or any EndObject once the
    ''' budget is spent.
    ''' </summary>
    Protected Iterator Function GetEntriesFlatten() As IEnumerable(Of JsonLogEntry)

        Dim json As New Newtonsoft.Json.JsonSerializer()
        For Each Str As Tuple(Of String, Stream) In StreamFactory.GetStreams(From, Recurse)
            StreamLineNumber = 0
            CurrentStreamName = Str.Item1
            StreamRecordIndex = 0
            Using st = New AdvancedTextReader(Str.Item2, TextReaderOptions), reader = New Newtonsoft.Json.JsonTextReader(st) With {.SupportMultipleContent = True}

                Dim propertyFound As Boolean = String.IsNullOrEmpty(JsonPropertyToRead)
                Dim logEntry As New JsonLogEntry
                Dim logEntryNested As New JsonLogEntry
                Dim PropertyName As String
                ' Counts nested objects entered since the last reset, not the current depth. It is
                ' restored only after a yield or when a property named exactly PathEndToFlatten
                ' appears.
                Dim nestingCounter As Integer = MaxLevelToFlatten
                While reader.Read()
                    PropertyName = reader.Path
                    ' Because array indices are dropped, properties of different elements share
                    ' one key, and within a record a later element's value replaces an earlier
                    ' one.
                    PropertyName = System.Text.RegularExpressions.Regex.Replace(PropertyName, "\[\d+\]\.", ".")
                    If reader.TokenType = JsonToken.PropertyName Then
                        If CStr(reader.Value) = PathEndToFlatten Then
                            logEntryNested = New JsonLogEntry
                            nestingCounter = MaxLevelToFlatten
                        End If
                        Dim value As Object = Nothing
                        Try
                            If Not reader.Read() Then
                                Exit While
                            End If

                            If reader.TokenType = JsonToken.StartObject Then
                                If nestingCounter > 0 Then
                                    nestingCounter -= 1
                                    Continue While
                                End If
                                ' With the budget spent, the nested object is read whole as a
                                ' JObject and later stored as its JSON text.
                                value = Newtonsoft.Json.Linq.JObject.Load(reader)
                            Else
                                value = reader.Value
                            End If
                        Catch ex As JsonException
                            ' The exception is swallowed either way. Its message becomes the value
                            ' only when ErrorsToIgonre is positive or a debugger is attached;
                            ' otherwise the key gets Nothing.
                            If ErrorsToIgonre > 0 OrElse Debugger.IsAttached Then
                                value = ex.Message
                            End If
                        End Try
                        ' Every stored value is a string: numbers and booleans go through
                        ' ToString, a JObject becomes JSON text, and tokens whose reader value is
                        ' Nothing (JSON null, start of an array) stay Nothing.
                        value = If(value Is Nothing, Nothing, value.ToString)
                        logEntry(PropertyName) = value

                    End If

                    If reader.TokenType = JsonToken.EndObject Then
                        ' While budget remains, a nested object's end is skipped unless its path
                        ' matches PathEndToFlatten.
                        If nestingCounter > 0 AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(reader.Path, PathEndToFlatten, System.Text.RegularExpressions.RegexOptions.IgnorePatternWhitespace Or System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline) Then Continue While


                        StreamLineNumber = reader.LineNumber
                        StreamRecordIndex += 1
                        Yield logEntry
                        ' A new dictionary after each Yield lets the consumer keep the yielded
                        ' record without later tokens changing it; the budget is restored for the
                        ' next record.
                        logEntry = New JsonLogEntry
                        nestingCounter = MaxLevelToFlatten
                        Continue While

                    End If

                End While

            End Using
        Next
    End Function


End Class
