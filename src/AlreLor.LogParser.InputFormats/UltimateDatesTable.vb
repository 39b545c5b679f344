' Generates a calendar table as a log parser input. OpenInput sets the range, step and culture and
' places the cursor one step before the first date. Each ReadRecord then advances by Step days
' until the next date would pass [To], and GetValue computes every column from the current date on
' demand. Field names, count and types come from the private enum, so adding a member there adds a
' column. When From is after [To], the range is walked backwards.
Imports System.ComponentModel
Imports System.Globalization
Imports Humanizer


''' <summary>
''' Each row reports one date from From to [To] (Step days apart) in many formats, with text rendered
''' in the culture chosen by Culture.
''' </summary>
Public Class UltimateDatesTable
    Implements ILogParserInputContext
    ''' <summary>
    ''' Member order sets the column index and member names become the column names.
    ''' </summary>
    Private Enum UltimateDatesTableFields
        [Date]
        Year
        Quarter
        Month
        MonthName
        Day
        DayOfWeek
        DayName
        DayOfYear
        WeekOfYear
        IsWeekend
        Formatted
        Humanized
        RecordNumber
    End Enum

    ''' <summary>
    ''' Zero before the first read, then the 1-based row number.
    ''' </summary>
    Private m_currentRecord As Integer = 0
    Private m_currentDate As Date
    Private m_TheCulture As CultureInfo

    ''' <summary>
    ''' These defaults are fixed when the object is created: the first and last day of that year.
    ''' </summary>
    Public Property From As Date = New Date(Date.Today.Year, 1, 1)
    Public Property [To] As Date = New Date(Date.Today.Year, 12, 31)
    ''' <summary>
    ''' Days between two rows.
    ''' </summary>
    Public Property [Step] As Long = 1

    <DefaultValue("en-US")>
    Public Property Culture As String = "en-US"

    Public Function GetInputTypeCode() As String Implements ILogParserInputContext.GetInputTypeCode
        Return "Dates"
    End Function

    Public Sub CloseInput(abort As Boolean) Implements ILogParserInputContext.CloseInput
    End Sub

    Public Function GetFieldCount() As Integer Implements ILogParserInputContext.GetFieldCount
        Return [Enum].GetValues(GetType(UltimateDatesTableFields)).Length
    End Function

    Public Function GetFieldName(index As Integer) As String Implements ILogParserInputContext.GetFieldName
        ' An index outside the enum isn't rejected; its number is returned as text.
        Return CType(index, UltimateDatesTableFields).ToString("G")
    End Function

    ''' <summary>
    ''' IsWeekend and RecordNumber are reported as integers, like the numeric date parts.
    ''' </summary>
    Public Function GetFieldType(index As Integer) As Integer Implements ILogParserInputContext.GetFieldType
        Select Case CType(index, UltimateDatesTableFields)
            Case UltimateDatesTableFields.Date
                Return FieldType.Timestamp
            Case UltimateDatesTableFields.MonthName, UltimateDatesTableFields.DayName, UltimateDatesTableFields.Formatted, UltimateDatesTableFields.Humanized
                Return FieldType.String
            Case Else
                Return FieldType.Integer
        End Select
    End Function

    Public Function GetValue(index As Integer) As Object Implements ILogParserInputContext.GetValue
        Try
            Select Case CType(index, UltimateDatesTableFields)
                Case UltimateDatesTableFields.Date
                    Return m_currentDate
                Case UltimateDatesTableFields.Year
                    Return m_currentDate.Year
                Case UltimateDatesTableFields.Quarter
                    ' Integer division groups the months in threes: May gives (5-1)\3+1 = 2, and
                    ' December gives 11\3+1 = 4.
                    Return (m_currentDate.Month - 1) \ 3 + 1
                Case UltimateDatesTableFields.Month
                    Return m_currentDate.Month
                Case UltimateDatesTableFields.MonthName
                    Return m_TheCulture.DateTimeFormat.GetMonthName(m_currentDate.Month)
                Case UltimateDatesTableFields.Day
                    Return m_currentDate.Day
                Case UltimateDatesTableFields.DayOfWeek
                    ' Uses System.DayOfWeek numbering, so Sunday is 0 and Saturday is 6 whatever
                    ' the culture's first day of week.
                    Return CInt(m_currentDate.DayOfWeek)
                Case UltimateDatesTableFields.DayName
                    Return m_TheCulture.DateTimeFormat.GetDayName(m_currentDate.DayOfWeek)
                Case UltimateDatesTableFields.DayOfYear
                    Return m_currentDate.DayOfYear
                Case UltimateDatesTableFields.WeekOfYear
                    ' Follows the chosen culture's week rule and first day of week, so the same
                    ' date can get different week numbers under different cultures.
                    Return m_TheCulture.Calendar.GetWeekOfYear(m_currentDate, m_TheCulture.DateTimeFormat.CalendarWeekRule, m_TheCulture.DateTimeFormat.FirstDayOfWeek)
                Case UltimateDatesTableFields.IsWeekend
                    ' The weekend is fixed to Saturday and Sunday regardless of culture.
                    Return If(m_currentDate.DayOfWeek = System.DayOfWeek.Saturday OrElse m_currentDate.DayOfWeek = System.DayOfWeek.Sunday, 1, 0)
                Case UltimateDatesTableFields.Formatted
                    Return m_currentDate.ToString("D", m_TheCulture)
                Case UltimateDatesTableFields.Humanized
                    ' The text is relative to today's local date, so this column changes from day
                    ' to day.
                    Return m_currentDate.Humanize(False, Date.Today, m_TheCulture)
                Case UltimateDatesTableFields.RecordNumber
                    Return m_currentRecord
            End Select
        Catch ex As Exception
        End Try

        ' Any exception while formatting, or an index that matches no field, returns Nothing.
        Return Nothing
    End Function

    Public Sub OpenInput(fromText As String) Implements ILogParserInputContext.OpenInput
        ' "DEFAULT", in any case, keeps the property values; otherwise a comma list "from,to,step"
        ' with spaces and quotes trimmed overrides as many as are given.
        If fromText.Trim(" "c, "'"c).ToUpper() <> "DEFAULT" Then
            Dim s = fromText.Split(","c)
            ' Dates are parsed with the invariant culture, whatever Culture says.
            If s.Count >= 1 Then Me.From = Date.Parse(s(0).Trim(" "c, "'"c), CultureInfo.InvariantCulture)
            If s.Count >= 2 Then Me.To = Date.Parse(s(1).Trim(" "c, "'"c), CultureInfo.InvariantCulture)
            If s.Count >= 3 Then Me.Step = Long.Parse(s(2).Trim(" "c, "'"c))
        End If
        ' Step is made positive and at least 1, so 0 becomes 1 and -3 becomes 3. The direction
        ' comes only from comparing From with [To].
        Me.Step = Math.Max(1, Math.Abs(Me.Step))
        ' "current" in any case picks the thread's culture. Any other name goes to CultureInfo,
        ' which throws at open for an unknown name.
        If Culture.ToUpper().Trim() = "CURRENT" Then
            m_TheCulture = CultureInfo.CurrentCulture
        Else
            m_TheCulture = New CultureInfo(Culture.Trim())
        End If

        ' The first ReadRecord lands exactly on From.
        m_currentDate = If(From <= [To], From.AddDays(-[Step]), From.AddDays([Step]))
        m_currentRecord = 0
    End Sub

    Public Function ReadRecord() As Boolean Implements ILogParserInputContext.ReadRecord
        Dim nextDate = If(From <= [To], m_currentDate.AddDays([Step]), m_currentDate.AddDays(-[Step]))
        ' [To] itself is included, and the walk stops once the next date would pass it. With Step
        ' 3, From on day 10 and [To] on day 1, rows fall on days 10, 7, 4 and 1. From equal to
        ' [To] gives a single row.
        If (From <= [To] AndAlso nextDate > [To]) OrElse (From > [To] AndAlso nextDate < [To]) Then Return False
        m_currentDate = nextDate
        m_currentRecord += 1
        Return True
    End Function
End Class
