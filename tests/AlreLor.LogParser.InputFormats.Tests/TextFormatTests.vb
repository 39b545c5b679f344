''' <summary>
''' Checks the text input formats: each test feeds a small file written by WriteFile through Query
''' with the format's options, then checks the result column by column. The last two tests drive the
''' regex-based readers directly. They set the config file or DataFields, call OpenInput with a path
''' or a semicolon-separated list of paths, then call ReadRecord and GetValue by column index. For
''' RegexInputFormat and RegularExpressionEnhanced the configured fields start at index 3. For
''' TextFileFullInput index 0 holds the file path and the fields start at index 2.
''' </summary>
Public Class TextFormatTests

    <Fact>
    Public Sub Csv_HeaderNamesTheColumns()
        ' The quoted "be,ta" must stay one field, with its comma kept and its quotes removed.
        Dim dt = Query(WriteFile("a.csv", "Name,Count" & vbLf & "alpha,1" & vbLf & """be,ta"",2" & vbLf), "-i:CSV -DelimiterOptions.HasHeaderRow:TRUE", "SELECT Name, Count FROM t")
        Assert.Equal(New Object() {"alpha", "be,ta"}, Column(dt, "Name"))
    End Sub

    <Fact>
    Public Sub Tsv_WithoutHeader_NumbersTheColumns()
        ' Without a header row the columns can only be reached by position.
        Dim dt = Query(WriteFile("a.tsv", "x" & vbTab & "1" & vbLf & "y" & vbTab & "2" & vbLf), "-i:TSV -DelimiterOptions.HasHeaderRow:FALSE")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("y", dt.Rows(1)(0))
        ' Compared as text, so the check holds whatever type the reader gives the number.
        Assert.Equal("2", dt.Rows(1)(1).ToString())
    End Sub

    <Fact>
    Public Sub Delimiter_UsesTheGivenCharacter()
        ' The semicolon follows the option name directly, with no quoting.
        Dim dt = Query(WriteFile("a.txt", "Host;Port" & vbLf & "web;80" & vbLf & "db;5432" & vbLf), "-i:Delimiter -DelimiterOptions.DelimiterCharacter:; -DelimiterOptions.HasHeaderRow:TRUE", "SELECT Host, Port FROM t")
        Assert.Equal(New Object() {"web", "db"}, Column(dt, "Host"))
    End Sub

    <Fact>
    Public Sub W3C_FieldsLineNamesTheColumns()
        Dim log = "#Software: test" & vbLf & "#Fields: date time c-ip cs-method cs-uri-stem sc-status" & vbLf &
                  "2026-01-01 10:00:00 10.0.0.1 GET /index.html 200" & vbLf & "2026-01-01 10:00:05 10.0.0.2 POST /login 302" & vbLf
        ' Column names come from the #Fields line, and the #Software line yields no row, leaving
        ' two.
        Dim dt = Query(WriteFile("u_ex.log", log), "-i:W3C")
        Assert.Equal(New Object() {"/index.html", "/login"}, Column(dt, "cs-uri-stem"))
        Assert.Equal("10.0.0.2", dt.Rows(1)("c-ip"))
    End Sub

    <Fact>
    Public Sub TextLine_OneRowPerLine()
        ' The file name holds an apostrophe, so the path reaches the format with a quote character
        ' in it.
        Dim dt = Query(WriteFile("it's.log", "first" & vbLf & "second line" & vbLf & "third" & vbLf), "-i:TextLine")
        Assert.Equal(New Object() {"first", "second line", "third"}, Column(dt, "Text"))
    End Sub

    <Fact>
    Public Sub TextWord_OneRowPerWord()
        ' Words are runs of letters, digits and underscores: the comma, space and "!" separate or
        ' drop out, while gamma_1 stays whole.
        Dim dt = Query(WriteFile("a.log", "alpha, beta" & vbLf & "gamma_1!" & vbLf), "-i:TextWord")
        Assert.Equal(New Object() {"alpha", "beta", "gamma_1"}, Column(dt, "Word"))
    End Sub

    <Fact>
    Public Sub RegEx_LinesThatDontMatchJoinTheRecord()
        Dim log = "ERROR:disk full" & vbLf & "  at volume 2" & vbLf & "INFO:started" & vbLf
        ' The second line starts with spaces and does not match, so it joins the ERROR record
        ' instead of making its own, and two rows come out.
        Dim dt = Query(WriteFile("a.log", log), "-i:RegEx -RegularExpression:^(?<level>[A-Z]+):(?<msg>.*)", "SELECT level FROM t")
        Assert.Equal(New Object() {"ERROR", "INFO"}, Column(dt, "level"))
    End Sub

    <Fact>
    Public Sub RegEx_DefaultPatternUsesTheShippedGrokAliases()
        ' With no RegularExpression option the default pattern names the columns; "42" and "ctx"
        ' are matched but not checked here.
        Dim dt = Query(WriteFile("a.log", "2026-01-01 10:00:00 42 [7] INFO Main ctx - started" & vbLf), "-i:RegEx")
        Assert.Equal("2026-01-01 10:00:00", dt.Rows(0)("datetime_TIME"))
        Assert.Equal(New Object() {"7", "INFO", "Main", "started"}, {dt.Rows(0)("thread_INT"), dt.Rows(0)("level"), dt.Rows(0)("logger"), dt.Rows(0)("Message")})
    End Sub

    <Fact>
    Public Sub Log4jXml_OneRowPerEvent()
        Dim xml = "<log4j:event logger=""app.Main"" timestamp=""1767261600000"" level=""WARN"" thread=""7""><log4j:message>low disk</log4j:message>" &
                  "<log4j:locationInfo class=""app.Main"" method=""run"" file=""Main.java"" line=""42""/></log4j:event>" & vbLf &
                  "<log4j:event logger=""app.Db"" timestamp=""1767261601000"" level=""ERROR"" thread=""8""><log4j:message><![CDATA[query <failed>]]></log4j:message>" &
                  "<log4j:throwable>java.sql.SQLException</log4j:throwable><log4j:properties><log4j:data name=""user"" value=""bob""/></log4j:properties></log4j:event>" & vbLf
        Dim dt = Query(WriteFile("a.xml", xml), "-i:log4jXML")
        ' The CDATA section gives its text as written, angle brackets included.
        Assert.Equal(New Object() {"low disk", "query <failed>"}, Column(dt, "Message"))
        Assert.Equal("42", dt.Rows(0)("Line"))
        ' Each log4j:data element becomes name=value in Properties.
        Assert.Equal("user=bob", dt.Rows(1)("Properties"))
        ' The timestamp is epoch milliseconds read as UTC and shown in local time, so the expected
        ' UTC value is converted the same way before the comparison.
        Assert.Equal(New DateTime(2026, 1, 1, 10, 0, 1, DateTimeKind.Utc).ToLocalTime(), Date.Parse(dt.Rows(1)("TimeStamp").ToString()))
    End Sub

    <Fact>
    Public Sub JsonLog_OneRowPerObject()
        Dim dt = Query(WriteFile("a.json", "{""level"":""info"",""ms"":12}" & vbLf & "{""level"":""error"",""ms"":40}" & vbLf), "-i:JsonLog", "SELECT level, ms FROM t")
        Assert.Equal(New Object() {"info", "error"}, Column(dt, "level"))
        ' Whole JSON numbers come back as Long.
        Assert.Equal(40L, dt.Rows(1)("ms"))
    End Sub

    ''' <summary>Writes a regex config and returns its path with a backslash, so the formats use it as given.</summary>
    Private Shared Function WriteRegexConfig(dir As String, regex As String, ParamArray fields As String()) As String
        ' Each field spec is split at its colons into name and type; a spec with no colon throws,
        ' and anything after a second colon is dropped.
        IO.File.WriteAllText(Path.Combine(dir, "regex.xml"), New XElement("config", New XElement("regex", regex),
                             New XElement("fields", fields.Select(Function(f) New XElement("field", New XAttribute("name", f.Split(":"c)(0)), New XAttribute("type", f.Split(":"c)(1)))))).ToString())
        Return dir & "\regex.xml"
    End Function

    <Fact>
    Public Sub RegexFormats_DateWithoutFormatThatDoesNotParseIsNull()
        Dim log = WriteFile("a.log", "soon started" & vbLf)
        ' "soon" is not a timestamp and the config gives no format, so the when field reads as
        ' NULL while the record itself is kept.
        Dim lines As New AlreLor.LogParser.InputFormats.RegexInputFormat With {.ConfigFile = WriteRegexConfig(Path.GetDirectoryName(log), "^(?<when>\S+)\s(?<msg>.*)$", "when:Timestamp", "msg:String")}
        lines.OpenInput(log)
        Assert.True(lines.ReadRecord())
        Assert.Equal("started", lines.GetValue(4))
        Assert.Null(lines.GetValue(3))
        ' Reuses the same config file; here the whole file is one record.
        Dim files As New AlreLor.LogParser.InputFormats.TextFileFullInput With {.ConfigFile = lines.ConfigFile}
        files.OpenInput(log)
        Assert.True(files.ReadRecord())
        Assert.Null(files.GetValue(2))

        ' The same pattern is given as properties instead of a config file, and the field indexes
        ' match those of RegexInputFormat.
        Dim enhanced As New AlreLor.LogParser.InputFormats.RegularExpressionEnhanced With {.LineRegularExpression = "^(?<when>\S+)\s(?<msg>.*)$"}
        enhanced.DataFields = New List(Of AlreLor.LogParser.InputFormats.DataFieldConfiguration) From {
            New AlreLor.LogParser.InputFormats.DataFieldConfiguration With {.name = "when", .type = AlreLor.LogParser.InputFormats.configFieldsFieldType.Timestamp},
            New AlreLor.LogParser.InputFormats.DataFieldConfiguration With {.name = "msg", .type = AlreLor.LogParser.InputFormats.configFieldsFieldType.String}}
        enhanced.OpenInput(log)
        Assert.True(enhanced.ReadRecord())
        Assert.Equal("started", enhanced.GetValue(4))
        Assert.Null(enhanced.GetValue(3))
    End Sub

    <Fact>
    Public Sub RegexFormats_IgnoredErrorsKeepTheRecordAndGoOnReading()
        Dim first = WriteFile("a.txt", "many" & vbLf & "5" & vbLf)
        Dim dir = Path.GetDirectoryName(first)
        Dim missing = Path.Combine(dir, "missing.txt")
        ' A record per line: the file that can't be read is skipped, the field that fails is NULL.
        Dim lines As New AlreLor.LogParser.InputFormats.RegexInputFormat With {.ConfigFile = WriteRegexConfig(dir, "^(?<count>\w+)$", "count:Integer"), .IgnoreErrors = True}
        ' The paths are separated by semicolons and read in order.
        lines.OpenInput(missing & ";" & first)
        Assert.True(lines.ReadRecord())
        Assert.Null(lines.GetValue(3))
        Assert.True(lines.ReadRecord())
        Assert.Equal(5, lines.GetValue(3))

        ' A record per file, likewise.
        Dim second = Path.Combine(dir, "b.txt")
        IO.File.WriteAllText(second, "count=5")
        ' The first file has no "count=" text, so its field is NULL; the missing file gives no
        ' record, the second file gives 5, and a fourth ReadRecord returns False.
        Dim files As New AlreLor.LogParser.InputFormats.TextFileFullInput With {.ConfigFile = WriteRegexConfig(dir, "count=(\w+)", "count:Integer"), .IgnoreErrors = True}
        files.OpenInput(first & ";" & missing & ";" & second)
        Assert.True(files.ReadRecord())
        Assert.Equal(first, files.GetValue(0))
        Assert.Null(files.GetValue(2))
        Assert.True(files.ReadRecord())
        Assert.Equal(second, files.GetValue(0))
        Assert.Equal(5, files.GetValue(2))
        Assert.False(files.ReadRecord())
    End Sub
End Class
