' Generates a table of numbers instead of reading a file, presenting each number as one record
' with many textual renderings. The caller opens the input with a range specification, then calls
' ReadRecord repeatedly and reads columns through GetValue until ReadRecord returns False.
' OpenInput settles the range, step and culture, and positions the counter one step before the
' first value. ReadRecord advances the shared counter and record number. GetValue formats the
' current counter on demand with framework format strings and Humanizer extensions, so nothing is
' stored per record.
Imports System.ComponentModel
Imports System.Globalization
Imports Humanizer


Public Class UltimateNumbersTable
    Implements ILogParserInputContext
    ''' <summary>
    ''' Declaration order defines the column indexes, and GetFieldCount counts these members, so
    ''' adding or reordering a member changes the table's columns.
    ''' </summary>
    Private Enum UltimateNumbersTableFields
        Number
        Formatted
        Ordinal
        Words
        OrdinalWords
        IsEven
        IsOdd
        Hex
        Octal
        Binary
        Roman
        Metric
        ByteSize
        Currecny
        Percent
        Exponential
        RecordNumber
    End Enum

    ''' <summary>
    ''' Record number is 0 after OpenInput and becomes 1 on the first successful ReadRecord.
    ''' </summary>
    Private Dim m_currentRecord As Integer = 0
    Private Dim m_currentNumber As Long = 1L
    ''' <summary>
    ''' Set only in OpenInput, so culture-dependent columns need OpenInput to run before GetValue.
    ''' </summary>
    Private Dim m_TheCulture As CultureInfo
    Private Dim m_Step As Object = 1

    Public Property From As Long = 1
    Public Property [To] As Long = 10000
    Public Property [Step] As Long = 1

    <DefaultValue("en-US")>
    Public Property Culture As String = "en-US"

    Public Function GetInputTypeCode() As String Implements ILogParserInputContext.GetInputTypeCode
        Return "Numbers"
    End Function

    Public Sub CloseInput(abort As Boolean) Implements ILogParserInputContext.CloseInput
    End Sub

    Public Function GetFieldCount() As Integer Implements ILogParserInputContext.GetFieldCount
        Return [Enum].GetValues(GetType(UltimateNumbersTableFields)).Length
    End Function

    Public Function GetFieldName(index As Integer) As String Implements ILogParserInputContext.GetFieldName
        ' The "G" format yields the member name; an index outside the enum comes back as its
        ' digits.
        Return CType(index, UltimateNumbersTableFields).ToString("G")
    End Function

    Public Function GetFieldType(index As Integer) As Integer Implements ILogParserInputContext.GetFieldType
        ' Columns not matched below default to String; only RecordNumber, Number, IsEven and IsOdd
        ' report Integer.
        Dim theType = FieldType.[String]
        Select Case CType(index, UltimateNumbersTableFields)
            Case UltimateNumbersTableFields.RecordNumber
                theType = FieldType.[Integer]
            Case UltimateNumbersTableFields.Number
                theType = FieldType.[Integer]
            Case UltimateNumbersTableFields.Formatted
                theType = FieldType.[String]
            Case UltimateNumbersTableFields.Ordinal
                theType = FieldType.[String]
            Case UltimateNumbersTableFields.Words
                theType = FieldType.[String]
            Case UltimateNumbersTableFields.OrdinalWords
                theType = FieldType.[String]
            Case UltimateNumbersTableFields.IsEven
                theType = FieldType.[Integer]
            Case UltimateNumbersTableFields.IsOdd
                theType = FieldType.[Integer]
            Case UltimateNumbersTableFields.Hex

                theType = FieldType.[String]
            Case UltimateNumbersTableFields.Octal
                theType = FieldType.[String]
            Case UltimateNumbersTableFields.Binary
                theType = FieldType.[String]
            Case UltimateNumbersTableFields.Roman
                theType = FieldType.[String]
            Case UltimateNumbersTableFields.Metric
                theType = FieldType.[String]
            Case UltimateNumbersTableFields.ByteSize
                theType = FieldType.[String]
            Case UltimateNumbersTableFields.Currecny
                theType = FieldType.[String]
            Case UltimateNumbersTableFields.Percent
                theType = FieldType.[String]
            Case UltimateNumbersTableFields.Exponential
                theType = FieldType.[String]
        End Select
        Return theType
    End Function

    Public Function GetValue(index As Integer) As Object Implements ILogParserInputContext.GetValue
        ' Any exception from a conversion is caught, and the method then falls through to return
        ' Nothing, so a value outside the Int32 range yields Nothing for the columns that call
        ' Convert.ToInt32.
        Try
            Select Case CType(index, UltimateNumbersTableFields)
                Case UltimateNumbersTableFields.RecordNumber
                    Return m_currentRecord
                Case UltimateNumbersTableFields.Number
                    Return m_currentNumber
                Case UltimateNumbersTableFields.Formatted
                    Return m_currentNumber.ToString("#,##0", m_TheCulture)
                Case UltimateNumbersTableFields.Ordinal
                    Try
                        Return Convert.ToInt32(m_currentNumber).Ordinalize(m_TheCulture)
                    Catch ex As Exception

                    End Try

                Case UltimateNumbersTableFields.Words
                    Return m_currentNumber.ToWords(m_TheCulture)
                Case UltimateNumbersTableFields.OrdinalWords
                    Return Convert.ToInt32(m_currentNumber).ToOrdinalWords(m_TheCulture)
                Case UltimateNumbersTableFields.IsEven
                    ' Flags are returned as 1 or 0 to match the Integer type reported by
                    ' GetFieldType.
                    If m_currentNumber Mod 2 = 0 Then
                        Return 1
                    Else
                        Return 0
                    End If
                Case UltimateNumbersTableFields.IsOdd
                    If m_currentNumber Mod 2 <> 0 Then
                        Return 1
                    Else
                        Return 0
                    End If
                Case UltimateNumbersTableFields.Hex
                    Return m_currentNumber.ToString("X")
                Case UltimateNumbersTableFields.Octal
                    Return Convert.ToString(m_currentNumber, 8)
                Case UltimateNumbersTableFields.Binary
                    Return Convert.ToString(m_currentNumber, 2)
                Case UltimateNumbersTableFields.Roman
                    ' Values of zero or below take the minus-prefixed branch; the absolute value
                    ' is converted before ToRoman.
                    If m_currentNumber > 0 Then
                        Return Convert.ToInt32(Math.Abs(m_currentNumber)).ToRoman()
                    Else
                        Return "-" & Convert.ToInt32(Math.Abs(m_currentNumber)).ToRoman()
                    End If
                Case UltimateNumbersTableFields.Metric

                    Return Convert.ToInt32(m_currentNumber).ToMetric(True, False, 2).ApplyCase(LetterCasing.Title)
                Case UltimateNumbersTableFields.ByteSize
                    Return Convert.ToInt32(m_currentNumber).Bytes().Humanize("0.##", m_TheCulture)
                Case UltimateNumbersTableFields.Currecny
                    Return m_currentNumber.ToString("C", m_TheCulture)
                Case UltimateNumbersTableFields.Percent
                    ' Dividing by 100 makes the "P" format show the number itself as the
                    ' percentage, so 25 becomes 0.25 and renders as 25 percent in the chosen
                    ' culture's style.
                    Return (m_currentNumber / 100).ToString("P", m_TheCulture)
                Case UltimateNumbersTableFields.Exponential
                    Return m_currentNumber.ToString("E", m_TheCulture)
            End Select
        Catch ex As Exception
            If Debugger.IsAttached Then
            End If
        End Try


        Return Nothing
    End Function

    Public Sub OpenInput(fromText As String) Implements ILogParserInputContext.OpenInput
        ' A "DEFAULT" argument, in any case and with surrounding spaces or single quotes, keeps
        ' the From, To and Step properties as they are. Otherwise up to three comma-separated
        ' numbers replace From, To and Step in that order, and missing parts keep their property
        ' values. Long.Parse throws on text that is not a number.
        If fromText.Trim(" "c, "'"c).ToUpper() <> "DEFAULT" Then
            Dim s = fromText.Split(","c)
            If s.Count >= 1 Then
                Me.From = Long.Parse(s(0).Trim(" "c, "'"c))
            End If
            If s.Count >= 2 Then
                [To] = Long.Parse(s(1).Trim(" "c, "'"c))
            End If

            If s.Count >= 3 Then
                Me.Step = Long.Parse(s(2).Trim(" "c, "'"c))
            End If

        End If
        ' Direction comes only from comparing From with To, so the step is always kept
        ' non-negative.
        Me.Step = Math.Abs(Me.Step)
        ' "CURRENT" picks the thread's culture; any other text is passed to CultureInfo as a
        ' culture name.
        If Culture.ToUpper().Trim() = "CURRENT" Then
            m_TheCulture = CultureInfo.CurrentCulture
        Else
            m_TheCulture = New CultureInfo(Culture.Trim())
        End If

        ' Starting one step outside the range means the first ReadRecord lands exactly on From.
        If From <= [To] Then
            m_currentNumber = From - [Step]
        Else
            m_currentNumber = From + [Step]
        End If

        m_currentRecord = 0
    End Sub

    Public Function ReadRecord() As Boolean Implements ILogParserInputContext.ReadRecord
        ' Ascending runs stop once the next step would pass [To]; descending runs do the same in
        ' the other direction.
        If From <= [To] Then
            ' For From=1, To=10, Step=3, the counter starts at -2 and yields 1, 4, 7 and 10; at 10
            ' it is greater than 7, so reading stops.
            If m_currentNumber > [To] - [Step] Then
                Return False
            Else
                m_currentRecord += 1
                m_currentNumber += [Step]
            End If
        Else

            ' For "5,1,2", the counter starts at 7 and yields 5, 3 and 1; at 1 it is less than 3,
            ' so reading stops.
            If m_currentNumber < [To] + [Step] Then
                Return False
            Else
                m_currentRecord += 1
                m_currentNumber -= [Step]
            End If
        End If


        Return True
    End Function
End Class
