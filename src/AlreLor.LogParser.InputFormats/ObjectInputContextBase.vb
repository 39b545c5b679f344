' Adapts LogParser's input-context calls to overridable implementation methods and wraps every
' failure as a LogparserCustomPluginException. Field count, names, types and values come from an
' IValuesExtractor that the derived class creates in InitValueExtractor. OpenInput calls
' InitValueExtractor before OpenInputImplementation. GetValue converts values to forms that match
' the reported field types, and on conversion errors it returns null or a per-type marker value.
' ReadRecord counts records and lets reading continue past up to ErrorsToIgonre failures, where -1
' means all failures are skipped.
Imports System.Data
Imports AlreLor.InputOutput
Imports AlreLor.InputOutput.ValueExtractors
Imports AlreLor.LogParser.InputFormats.Helpers
Imports LogParser

''' <summary>
''' Generates a dual COM class interface covering the public members, including the configuration
''' properties.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Public MustInherit Class ObjectInputContextBase
    Implements ILogParserInputContext

    Public MustOverride Function GetInputTypeCode() As String Implements ILogParserInputContext.GetInputTypeCode
    Protected MustOverride Sub OpenInputImplementation(from As String)
    Protected MustOverride Function ReadRecordImplementation() As Boolean

    Protected Sub New()

    End Sub

    <System.ComponentModel.Description("Max number of errors allowed. 0 don't ignore errors; -1 to ignore all reading errors.")>
    <System.ComponentModel.DefaultValue(CInt(0))>
    <System.ComponentModel.Category("4. Error handling")>
    Public Property ErrorsToIgonre As Integer = 0

    <System.ComponentModel.Description("Ignore the value exceptions and return null. Otherwise string fields will be set to error message for debugging.")>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Category("4. Error handling")>
    Public Property IgnoreConvertExceptions As Boolean = False

    ''' <summary>
    ''' Number of read failures skipped so far in the current input. OpenInput resets it, and
    ''' ReadRecord compares it with ErrorsToIgonre.
    ''' </summary>
    Private m_ErrosCount As Object = 0

    <System.ComponentModel.Browsable(False)>
    Public Property RecordIndex As Int64 = 0

    Protected Property From As String = Nothing

    <System.Runtime.InteropServices.ComVisibleAttribute(False)>
    Protected Property ValueExtractor As IValuesExtractor

    Protected Property CurrentObject As Object = Nothing

    Public Function GetFieldCount() As Integer Implements ILogParserInputContext.GetFieldCount
        Try
            Return GetFieldCountImplementation()
        Catch ex As Exception
            Throw New LogparserCustomPluginException(ex)
        End Try
    End Function

    Public Function GetFieldName(index As Integer) As String Implements ILogParserInputContext.GetFieldName
        Try
            Return GetFieldNameImplementation(index)
        Catch ex As Exception
            Throw New LogparserCustomPluginException(ex)
        End Try
    End Function

    Public Function GetFieldType(index As Integer) As Integer Implements ILogParserInputContext.GetFieldType
        Try
            Return GetFieldTypeImplementation(index)
        Catch ex As Exception
            Throw New LogparserCustomPluginException(ex)
        End Try
    End Function

    Public Function GetValue(index As Integer) As Object Implements ILogParserInputContext.GetValue
        '1. If exceptions are ignored return null od if
        '2. Otherwise check the datatype
        '3. If column datetype is null or dbnull and exception are ignored return null

        Try

            Dim val = Me.GetValueImplementation(index)
            If val Is Nothing Then Return Nothing

            ' Both null and DBNull become Nothing, which LogParser receives as a null field.
            If IsDBNull(val) Then Return Nothing

            Dim vt = val.GetType()

            Dim t As Type = If(vt.IsGenericType AndAlso vt.GetGenericTypeDefinition() = GetType(System.Nullable(Of )), System.Nullable.GetUnderlyingType(vt), vt)

            If t Is GetType(TimeSpan) Then
                ' TimeSpan values are reported as Timestamp by GetFieldTypeImplementation, so they
                ' are shifted onto a fixed date. For example, 02:30:00 becomes 1900-01-01
                ' 02:30:00.
                Return New DateTime(1900, 1, 1) + CType(val, TimeSpan)
            End If

            Select Case System.Type.GetTypeCode(t)
                ' Numbers, dates and strings pass through unchanged. Boolean and every other type
                ' are sent as text, so True becomes "True".
                Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal, TypeCode.DateTime, TypeCode.String
                    Return val
                Case TypeCode.Boolean
                    Return val.ToString()
                Case Else
                    Return val.ToString()
            End Select

        Catch ex As Exception

            ' With IgnoreConvertExceptions set, any failure yields a null field.
            If Me.IgnoreConvertExceptions Then
                Return Nothing
            Else

                ' At most five debug messages are logged per open, using the inner exception's
                ' message when there is one.
                If m_InternalGetValueErrorLogCount > 0 Then
                    m_InternalGetValueErrorLogCount -= 1
                    Dim ei = If(ex.InnerException Is Nothing, ex, ex.InnerException)
                    CommonServiceProviders.Logger.Debug(String.Format("Error in get value for field with index {0}: {1}", index, ei.Message), Nothing)
                End If

                ' Returns a marker that fits the declared field type: DateTime.MinValue, NaN,
                ' Int32.MinValue, or "ERROR: " followed by the message for text fields.
                Select Case Me.GetFieldType(index)
                    Case FieldType.Timestamp
                        Return DateTime.MinValue
                    Case FieldType.Real
                        Return Double.NaN
                    Case FieldType.Integer
                        Return Int32.MinValue
                    Case Else
                        Return "ERROR: " + ex.Message
                End Select


            End If

        End Try


    End Function

    ''' <summary>
    ''' Remaining number of GetValue error messages that may be logged. OpenInput sets it back to 5.
    ''' </summary>
    Private m_InternalGetValueErrorLogCount As Object = 5

    Public Sub OpenInput(from As String) Implements ILogParserInputContext.OpenInput
        Try
            ' Counters are reset and the extractor is built before OpenInputImplementation runs,
            ' so the derived open code can already rely on ValueExtractor.
            Me.From = from
            Me.m_ErrosCount = 0
            Me.RecordIndex = 0
            Me.m_InternalGetValueErrorLogCount = 5
            Me.InitValueExtractor()
            OpenInputImplementation(from)
        Catch ex As Exception
            Throw New LogparserCustomPluginException(ex)
        End Try
    End Sub

    Public Sub CloseInput(abort As Boolean) Implements ILogParserInputContext.CloseInput
        Try
            CloseInputImplementation(abort)
        Catch ex As Exception
            Throw New LogparserCustomPluginException(ex)
        End Try
    End Sub

    Public Function ReadRecord() As Boolean Implements ILogParserInputContext.ReadRecord
        Try
            'accessing From property is the fastest way (alternative way is call a dummy function)  to make PropertyGrid update /refresh the From
            'property because logparser SDK caches input format properties as ComObject proxy which overrides the .NET implementation
            Me.From = Me.From
            Me.RecordIndex += 1
            Return ReadRecordImplementation()
        Catch ex As Exception
            ' A failure throws once the skipped count reaches the limit. With ErrorsToIgonre = 2,
            ' the first two failures are skipped and the third throws with a suffix saying 2 were
            ' ignored. With 0 the first failure throws without a suffix. With -1 the limit is
            ' never checked.
            If Me.ErrorsToIgonre >= 0 AndAlso m_ErrosCount >= Me.ErrorsToIgonre Then
                Throw New LogparserCustomPluginException(
                    ex.Message & If(Me.ErrorsToIgonre > 0, String.Format(". This is the last error after {0} previously ignored.", Me.ErrorsToIgonre), ""), ex)
            Else
                ' Returning True lets LogParser keep going after the failed record instead of
                ' ending the input.
                Me.m_ErrosCount += 1
                Return True
            End If
        End Try
    End Function

    ''' <summary>
    ''' Does nothing by default. Derived classes override it to release their resources.
    ''' </summary>
    Protected Overridable Sub CloseInputImplementation(abort As Boolean)
    End Sub

    Protected MustOverride Sub InitValueExtractor()

    Protected Overridable Function GetFieldCountImplementation() As Integer
        ' Without an extractor there are no fields. The name, type and value fallbacks below
        ' return Field{n}, String and the current object's text.
        If Me.ValueExtractor Is Nothing Then
            Return 0
        Else
            Return (Me.ValueExtractor.GetFieldCount())
        End If
    End Function

    Protected Overridable Function GetFieldNameImplementation(index As Integer) As String
        If Me.ValueExtractor Is Nothing Then

            Return String.Format("Field{0}", index)

        Else

            Return Me.ValueExtractor.GetFieldCaption(index)

        End If
    End Function

    Protected Overridable Function GetFieldTypeImplementation(index As Integer) As Integer
        If Me.ValueExtractor Is Nothing Then
            Return FieldType.String
        End If

        Dim t As FieldType = FieldType.String

        Dim vt = Me.ValueExtractor.GetFieldType(index)
        If vt Is GetType(TimeSpan) OrElse vt Is GetType(TimeSpan?) Then Return FieldType.Timestamp
        ' Nullable types map as their underlying type. TimeSpan is reported as Timestamp to match
        ' GetValue. Boolean and any type not listed (Char, String, objects) are reported as String.
        Select Case System.Type.GetTypeCode(If(vt.IsGenericType AndAlso vt.GetGenericTypeDefinition() = GetType(System.Nullable(Of )), System.Nullable.GetUnderlyingType(vt), vt))
            Case TypeCode.DateTime
                t = FieldType.Timestamp
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                t = FieldType.Real
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                t = FieldType.Integer
            Case TypeCode.Boolean
                t = FieldType.String
        End Select

        Return t
    End Function

    Protected Overridable Function GetValueImplementation(index As Integer) As Object
        If Me.ValueExtractor Is Nothing Then
            ' CurrentObject may be Nothing, in which case the value is Nothing.
            Return Me.CurrentObject?.ToString()
        Else
            ' Values come from the extractor for the current record. GetValue then converts them
            ' and catches any errors.
            Return Me.ValueExtractor.GetValue(index)
        End If
    End Function

End Class
