''' <summary>
''' Reads the generated table formats Numbers, Dates and MediaFiles through Query, where the FROM
''' text or the options decide which rows come out.
''' </summary>
Public Class TableFormatTests

    <Fact>
    Public Sub Numbers_FromToStep()
        ' From 10 to 1 in steps of 3 counts down 10, 7, 4, 1, and Words and Roman spell the same
        ' numbers.
        Dim dt = Query("10,1,3", "-i:Numbers", "SELECT Number, Words, Roman FROM t")
        Assert.Equal(New Object() {10L, 7L, 4L, 1L}, Column(dt, "Number"))
        Assert.Equal("seven", dt.Rows(1)("Words"))
        Assert.Equal("IV", dt.Rows(2)("Roman"))
        ' The last step that would pass To is not taken.
        Assert.Equal(New Object() {1L, 5L, 9L}, Column(Query("1,10,4", "-i:Numbers", "SELECT Number FROM t"), "Number"))
    End Sub

    <Fact>
    Public Sub Numbers_DefaultKeepsTheOptions()
        ' DEFAULT leaves the range to the options, which give 1 to 10000 when none are passed.
        Dim dt = Query("DEFAULT", "-i:Numbers", "SELECT MIN(Number) AS lo, MAX(Number) AS hi FROM t")
        Assert.Equal(New Object() {1L, 10000L}, dt.Rows(0).ItemArray)
        dt = Query("DEFAULT", "-i:Numbers -From:5 -To:7", "SELECT MIN(Number) AS lo, MAX(Number) AS hi FROM t")
        Assert.Equal(New Object() {5L, 7L}, dt.Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub Dates_OneRowPerDay()
        ' The month given has eight weekend days; the first weekend row is its 1st, a Sunday, and
        ' Day holds the day of the month.
        Dim dt = Query("2026-02-01,2026-02-28", "-i:Dates", "SELECT Day, DayName, IsWeekend FROM t WHERE IsWeekend = 1")
        Assert.Equal(8, dt.Rows.Count)
        Assert.Equal("Sunday", dt.Rows(0)("DayName"))
        Assert.Equal(1L, dt.Rows(0)("Day"))
    End Sub

    <Fact>
    Public Sub MediaFiles_ReadsAudioProperties()
        ' A one-second 8 kHz mono 16-bit WAV file.
        Dim file = WriteFile("tone.wav", "")
        Using w As New BinaryWriter(IO.File.Create(file))
            ' 8000 samples of 2 bytes each give 16000 bytes, and at a byte rate of 16000 per
            ' second that is one second.
            Dim dataLen = 16000
            w.Write("RIFF".ToCharArray()) : w.Write(36 + dataLen) : w.Write("WAVEfmt ".ToCharArray())
            ' The PCM fmt chunk: size 16, format 1, one channel, 8000 Hz, 16000 bytes per second,
            ' block align 2, 16 bits per sample.
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000) : w.Write(CShort(2)) : w.Write(CShort(16))
            w.Write("data".ToCharArray()) : w.Write(dataLen)
            For i = 0 To 7999
                w.Write(CShort(Math.Sin(i / 8.0) * 3000))
            Next
        End Using
        Dim dt = Query(Path.Combine(Path.GetDirectoryName(file), "*.wav"), "-i:MediaFiles", "SELECT Name, AudioSampleRate, AudioChannels, DurationInSeconds FROM t")
        Assert.Equal("tone.wav", dt.Rows.Cast(Of DataRow).Single()("Name"))
        Assert.Equal(8000L, dt.Rows(0)("AudioSampleRate"))
        Assert.Equal(1L, dt.Rows(0)("AudioChannels"))
        ' Compared to one decimal place, so a duration near 1.0 passes.
        Assert.Equal(1.0, CDbl(dt.Rows(0)("DurationInSeconds")), 1)
    End Sub
End Class
