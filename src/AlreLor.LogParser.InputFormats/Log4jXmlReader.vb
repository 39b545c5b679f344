' Turns log4j or log4net XML event streams into Log4jEvent records, one per event element.
' GetEntries walks every stream from StreamFactory and parses it as an XML fragment with both
' prefixes predeclared. It hands each event element to ParseEvent, and the position fields it sets
' before each Yield describe the record just produced. GetEnumerator exposes the same lazy
' sequence, so streams are opened only as records are read.
Imports System.IO
Imports System.Xml
Imports AlreLor.InputOutput
Imports AlreLor.InputOutput.ValueExtractors

''' <summary>
''' Reads log4j/log4net XMLLayout files: a sequence of &lt;log4j:event&gt; elements with no root
''' element and an undeclared prefix. Each event becomes a row.
''' </summary>
Public Class Log4jXmlReader
    Inherits MultiFileReaderInputContextBase

    ''' <summary>
    ''' A field stays Nothing, or the default date, when its attribute or child element is absent.
    ''' </summary>
    Public Class Log4jEvent
        Public Property Logger As String
        Public Property TimeStamp As Date
        Public Property Level As String
        Public Property Thread As String
        Public Property Message As String
        Public Property NDC As String
        Public Property Throwable As String
        Public Property [Class] As String
        Public Property Method As String
        Public Property File As String
        Public Property Line As String
        Public Property Properties As String
    End Class

    Public Overrides Function GetInputTypeCode() As String
        Return "log4jXML"
    End Function

    Protected Overrides Sub InitValueExtractor()
        Me.ValueExtractor = New ObjectPropertiesValueExtractor(GetType(Log4jEvent))
    End Sub

    Public Overrides Function GetEnumerator() As IEnumerator
        Return GetEntries().GetEnumerator()
    End Function

    ''' <summary>
    ''' Attributes are read with CStr, which gives Nothing for a missing attribute rather than
    ''' throwing.
    ''' </summary>
    Private Shared Function ParseEvent(e As XElement) As Log4jEvent
        Dim ev As New Log4jEvent With {
            .Logger = CStr(e.Attribute("logger")),
            .Level = CStr(e.Attribute("level")),
            .Thread = CStr(e.Attribute("thread"))}
        Dim ts = CStr(e.Attribute("timestamp"))
        Dim ms As Long
        ' An integer timestamp counts milliseconds since the Unix epoch in UTC, so "1500" is one
        ' and a half seconds past that epoch before the shift to local time. Any other text goes
        ' through DateTime.Parse, and a missing attribute leaves TimeStamp at its default.
        If Long.TryParse(ts, ms) Then
            ev.TimeStamp = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMilliseconds(ms).ToLocalTime()
        ElseIf ts IsNot Nothing Then
            ev.TimeStamp = DateTime.Parse(ts, Globalization.CultureInfo.InvariantCulture)
        End If
        Dim props As New List(Of String)
        For Each c In e.Elements()
            ' Child elements are matched by local name, so log4j: and log4net: children are
            ' handled alike.
            Select Case c.Name.LocalName
                Case "message"
                    ev.Message = c.Value
                Case "NDC"
                    ev.NDC = c.Value
                Case "throwable", "exception"
                    ev.Throwable = c.Value
                Case "locationInfo"
                    ev.Class = CStr(c.Attribute("class"))
                    ev.Method = CStr(c.Attribute("method"))
                    ev.File = CStr(c.Attribute("file"))
                    ev.Line = CStr(c.Attribute("line"))
                Case "properties"
                    For Each d In c.Elements()
                        ' Properties are flattened into name=value pairs, for example "user=1;
                        ' host=a".
                        props.Add(CStr(d.Attribute("name")) & "=" & CStr(d.Attribute("value")))
                    Next
            End Select
        Next
        If props.Count > 0 Then ev.Properties = String.Join("; ", props)
        Return ev
    End Function

    Protected Iterator Function GetEntries() As IEnumerable(Of Log4jEvent)
        ' A value of N skips N-1 failing streams, and the Nth failure rethrows.
        Dim errorCount As Integer = ErrorsToIgonre
        For Each entry In StreamFactory.GetStreams(From, Recurse)
            Using entry.Item2
                Try
                    ' Reset for each stream, so they describe only the current stream.
                    StreamLineNumber = 0
                    CurrentStreamName = entry.Item1
                    StreamRecordIndex = 0

                    ' The prefixes are declared here because the fragments don't declare them.
                    Dim nt As New NameTable
                    Dim nsm As New XmlNamespaceManager(nt)
                    nsm.AddNamespace("log4j", "http://jakarta.apache.org/log4j/")
                    nsm.AddNamespace("log4net", "http://logging.apache.org/log4net/schemas/log4net-events-1.2/")
                    Dim settings As New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment, .IgnoreWhitespace = True, .IgnoreComments = True}
                    Using textReader As New AdvancedTextReader(entry.Item2, TextReaderOptions), reader = XmlReader.Create(textReader, settings, New XmlParserContext(nt, nsm, Nothing, XmlSpace.None))
                        reader.MoveToContent()
                        While Not reader.EOF
                            ' Any element whose local name is event counts, whatever its prefix;
                            ' other nodes are stepped over one Read at a time.
                            If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "event" Then
                                ' The line is taken before ReadFrom, which moves the reader past
                                ' the whole element. That move is also why this branch needs no
                                ' Read call.
                                StreamLineNumber = CType(reader, IXmlLineInfo).LineNumber
                                Dim e = CType(XNode.ReadFrom(reader), XElement)
                                StreamRecordIndex += 1
                                FullRecord = e.ToString(SaveOptions.DisableFormatting)
                                Yield ParseEvent(e)
                            Else
                                reader.Read()
                            End If
                        End While
                    End Using
                    Continue For
                Catch ex As Exception
                    ' A failure ends the current stream and drops its remaining events.
                    ' Enumeration goes on with the next stream while the budget lasts.
                    errorCount -= 1
                    If errorCount <= 0 Then
                        Throw
                    End If
                End Try
            End Using
        Next
    End Function
End Class
