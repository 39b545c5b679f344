' Exposes an expression function, named by FunctionName, that turns XML text into one string of
' key-value pairs for DevExpress criteria expressions. Evaluate reads up to three operands (XML
' text, value separator, pair separator), fills in defaults for any that are missing and passes
' the work to Utilities.XmlHelpers.XmlToKeyValuePairs. The browsable members describe the function
' to the editor: text category, one to three String operands. Format writes a call back out as
' text using the same FunctionName that Name reports.
Imports DevExpress.Data.Filtering

Namespace CalculatedFieldEditor.CustomFunctions
    Public NotInheritable Class XmlToKeyValuePairsOperator
        Implements ICustomFunctionOperatorBrowsable, ICustomFunctionOperatorFormattable
        Public Const FunctionName As String = "Xml_ToKeyValuePairs"
        ''' <summary>
        ''' Always String, whatever operand types are given.
        ''' </summary>
        Public Function ResultType(ParamArray operands() As Type) As Type Implements ICustomFunctionOperator.ResultType
            Return GetType(String)
        End Function

        ''' <summary>
        ''' Returns Nothing for an empty operand array or blank XML text. A separator operand passed
        ''' as Nothing stays Nothing rather than reverting to its default. Any exception is
        ''' swallowed and control falls through to return Nothing, except when a debugger is
        ''' attached, where it is rethrown.
        ''' </summary>
        Public Function Evaluate(ParamArray operands() As Object) As Object Implements ICustomFunctionOperator.Evaluate
            Try
                If Not operands?.Length > 0 Then
                    Return Nothing
                End If

                Dim xmlText As String = Nothing
                If operands.Length > 0 Then
                    xmlText = operands(0)?.ToString()
                End If

                If String.IsNullOrWhiteSpace(xmlText) Then
                    Return Nothing
                End If

                ' Example: a call with only the XML operand uses '=' here and ';' followed by CR
                ' LF below, so each pair comes out on its own line.
                Dim valuesSeparator As String = "="
                If operands.Length > 1 Then
                    valuesSeparator = operands(1)?.ToString()
                End If

                Dim pairSeparator As String = ";" & vbCrLf
                If operands.Length > 2 Then
                    pairSeparator = operands(2)?.ToString()
                End If

                Return Utilities.XmlHelpers.XmlToKeyValuePairs(xmlText, valuesSeparator, pairSeparator)
            Catch ex As Exception
                If Diagnostics.Debugger.IsAttached Then
                    Throw
                End If
            End Try

            Return Nothing
        End Function


        Public ReadOnly Property Name() As String Implements ICustomFunctionOperator.Name
            Get
                Return FunctionName
            End Get
        End Property

        Public ReadOnly Property Category() As FunctionCategory Implements ICustomFunctionOperatorBrowsable.Category
            Get
                Return FunctionCategory.Text
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements ICustomFunctionOperatorBrowsable.Description
            Get
                Return "Returns XML elements and attributes into a list of Key-Value pairs. Accepts 1, 2 or 3 parameters. Parameters xmlText (required), valuesSeparator (optional, default '='), pairSeparator (optional, default ';\r\n')."
            End Get
        End Property

        ''' <summary>
        ''' Matches the 1..3 range that MinOperandCount and MaxOperandCount report. The
        ''' non-short-circuit And is harmless because both sides are plain comparisons.
        ''' </summary>
        Public Function IsValidOperandCount(count As Integer) As Boolean Implements ICustomFunctionOperatorBrowsable.IsValidOperandCount
            Return count >= 1 And count <= 3
        End Function

        ''' <summary>
        ''' Every position accepts only String, whatever operandIndex and operandCount are.
        ''' </summary>
        Public Function IsValidOperandType(operandIndex As Integer, operandCount As Integer, type As Type) As Boolean Implements ICustomFunctionOperatorBrowsable.IsValidOperandType
            Return type = GetType(String)
        End Function

        Public ReadOnly Property MaxOperandCount() As Integer Implements ICustomFunctionOperatorBrowsable.MaxOperandCount
            Get
                Return 3
            End Get
        End Property

        Public ReadOnly Property MinOperandCount() As Integer Implements ICustomFunctionOperatorBrowsable.MinOperandCount
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' providerType is ignored, so every provider gets the same text. Example: operands "[Xml]"
        ''' and "'='" give Xml_ToKeyValuePairs([Xml],'='), with no space after the comma. A Nothing
        ''' or empty array gives Xml_ToKeyValuePairs().
        ''' </summary>
        Public Function Format(providerType As Type, ParamArray operands() As String) As String Implements ICustomFunctionOperatorFormattable.Format
            Dim sb As New System.Text.StringBuilder()
            sb.Append(FunctionName)
            sb.Append("(")
            Dim first As Boolean = True
            If operands IsNot Nothing AndAlso operands.Count > 0 Then
                For Each operand As String In operands
                    If Not first Then
                        sb.Append(",")
                    End If

                    sb.Append(operand)
                    first = False
                Next
            End If
            sb.Append(")")
            Return sb.ToString()
        End Function
    End Class
End Namespace
