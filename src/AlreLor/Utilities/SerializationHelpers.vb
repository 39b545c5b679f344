' Converts objects to and from text in three forms: XML through YAXLib, base64 of BinaryFormatter
' output, and a command-line style string of " -Name:value" pairs. The XML routines choose the
' serializer's exception policy from the build configuration and from whether a debugger is
' attached. GetCommandLineParametersFromObject walks public properties by reflection, recurses
' into nested non-collection objects under a dotted prefix, and leaves out values equal to their
' defaults. SetObjectFromCmdLineString makes a similar walk the other way. It reads each dotted
' name from a CommandLineArguments object and converts the text to the property's type, so ON/OFF
' and C#-escaped strings written by the first method are read back.
Imports AlreLor.RunningApplication
Imports AlreLor.CommonServiceProviders
Imports System.Reflection
Imports System.ComponentModel
Imports System.Text
Imports YAXLib
Imports System.Globalization

Namespace Utilities
Public Class SerializationHelpers

#Region "Constants and Variables"

    Private Const m_ThrowSerializationExceptionsInDebugMode As Boolean = True

#End Region


#Region "Serialization and Deserialization Routines"

    ''' <summary>
    ''' Private constructor, so the class is used only through its Shared members.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns the object as a string (XML dump)
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>    
    Public Shared Function DumpObject(obj As Object) As String

        ' The serializer is built for the runtime type of obj, so a Nothing argument fails at
        ' GetType.
        Dim yx As YAXSerializer

#If Not DEBUG Then
        ' In release builds an attached debugger still gets errors thrown; otherwise DoNotThrow
        ' with ignored exception types keeps serialization problems from being raised to the
        ' caller.
        If Debugger.IsAttached Then
            yx = New YAXSerializer(obj.GetType(), YAXExceptionHandlingPolicies.ThrowErrorsOnly)
        Else
            yx = New YAXSerializer(obj.GetType(), YAXExceptionHandlingPolicies.DoNotThrow, YAXExceptionTypes.Ignore)
        End If
#Else
        ' Debug builds always throw serialization errors.
        yx = New YAXSerializer(obj.GetType(), YAXExceptionHandlingPolicies.ThrowErrorsOnly)
#End If

        Return yx.Serialize(obj)

    End Function

    ''' <summary>
    ''' Sets the object in XML format
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="obdump"></param>    
    Public Shared Sub SetObject(ByRef obj As Object, obdump As String)

        ' VB string comparison treats Nothing as "", so both a Nothing and an empty dump leave obj
        ' untouched.
        If obdump <> "" Then
            Dim yx As YAXSerializer

#If Not DEBUG Then
            If Debugger.IsAttached Then
                yx = New YAXSerializer(obj.GetType, YAXExceptionHandlingPolicies.ThrowErrorsOnly)
            Else
                yx = New YAXSerializer(obj.GetType, YAXExceptionHandlingPolicies.DoNotThrow)
            End If
#Else
            yx = New YAXSerializer(obj.GetType, YAXExceptionHandlingPolicies.ThrowErrorsOnly)
#End If

            ' The XML is loaded into the existing instance rather than into a new one, so the
            ' caller's object keeps its identity; obj must not be Nothing because its type selects
            ' the serializer.
            yx.SetDeserializationBaseObject(obj)
            yx.Deserialize(obdump)
        End If

    End Sub

    Public Shared Function CreateObject(tp As Type, obdump As String) As Object
        ' As in SetObject, a Nothing dump compares equal to "" and also yields Nothing.
        If obdump = "" Then
            Return Nothing
        End If

        Dim yx As YAXSerializer

#If Not DEBUG Then
        If Debugger.IsAttached Then
            yx = New YAXSerializer(tp, YAXExceptionHandlingPolicies.ThrowErrorsOnly)
        Else
            yx = New YAXSerializer(tp, YAXExceptionHandlingPolicies.DoNotThrow)
        End If
#Else
        yx = New YAXSerializer(tp, YAXExceptionHandlingPolicies.ThrowErrorsOnly)
#End If

        ' Unlike SetObject, this builds a fresh instance of tp from the XML.
        Return yx.Deserialize(obdump)

    End Function

    ''' <summary>
    ''' Serializes the object to a string
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    Public Shared Function Base64Serializer(obj As Object) As String

        ' Nothing maps to "", which Base64Deserializer maps back to Nothing, so a null
        ' round-trips.
        If obj Is Nothing Then
            Return ""
        End If

        Dim bf As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream
        ' BinaryFormatter throws if obj or anything it references is not marked serializable; the
        ' exception is not caught here.
        bf.Serialize(ms, obj)
        ' ToArray copies the whole written buffer regardless of the stream position.
        Dim sret As String = System.Convert.ToBase64String(ms.ToArray)
        ms.Close()
        Return sret
    End Function

    ''' <summary>
    ''' Deserializes the object from a string
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    Public Shared Function Base64Deserializer(str As String) As Object

        If str Is Nothing OrElse str = "" Then
            Return Nothing
        End If

        Dim bf As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        ' Text that is not valid base64 throws FormatException from here to the caller.
        Dim bytes() As Byte = System.Convert.FromBase64String(str)
        Dim ms As New System.IO.MemoryStream(bytes)
        Dim o As Object = bf.Deserialize(ms)
        ms.Close()
        Return o
    End Function


#End Region

#Region "String handling"

    ''' <summary>
    ''' Returns the public properties of an object (not a collection) as command line parameters.
    ''' </summary>
    ''' <param name="obj">Object the values of which to return</param>
    ''' <param name="objWithDefaultValues"></param>
    ''' <param name="bReturnDefaultValues"></param>
    ''' <param name="prefixObject">optional, used when recursive calls are made to treat child objects; to be used in conjunction with the default value for objWithDefaultValues</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCommandLineParametersFromObject(obj As Object,
             Optional objWithDefaultValues As Object = Nothing,
             Optional bReturnDefaultValues As Boolean = False,
             Optional prefixObject As String = "") As String
        ' Builds one " -Name:value" pair per emitted property, each with a leading space, e.g. "
        ' -Width:10 -Enabled:ON".
        Dim props() As PropertyInfo
        Dim prop As PropertyInfo
        If obj Is Nothing Then Return ""
        Try
            Dim sb As StringBuilder = New StringBuilder
            Dim nfi As NumberFormatInfo = New NumberFormatInfo
            nfi.NumberDecimalSeparator = "."

            props = obj.GetType.GetProperties()
            For Each prop In props
                ' Indexed properties have getter parameters and cannot be read without an index,
                ' so they are skipped.
                If prop.GetGetMethod().GetParameters.Length <> 0 Then
                    Continue For
                End If
                Try
                    ' These two properties are always left out by name.
                    If prop.Name = "FormatType" OrElse prop.Name = "LpDirection" Then
                        Continue For
                    End If

                    ' Only writable properties are emitted, so each pair names something the
                    ' setter routine can assign.
                    If Not prop.CanWrite Then Continue For

                    ' Browsable(False) hides a property here, and the reader skips it too.
                    If prop.GetCustomAttributes(GetType(BrowsableAttribute), True).Length > 0 Then
                        Dim propw As BrowsableAttribute = DirectCast(prop.GetCustomAttributes(GetType(BrowsableAttribute), True)(0), BrowsableAttribute)
                        If Not propw.Browsable Then Continue For

                    End If


                    If prop.GetCustomAttributes(GetType(YAXDontSerializeAttribute), True).Length > 0 Then ' skip it if YAXDontSerializeAttribute is defined
                        Continue For
                    End If

                    ' A Nothing value produces no pair at all.
                    Dim propVal As Object = prop.GetValue(obj, Nothing)

                    Dim svalNew As String

                    If propVal Is Nothing Then Continue For
                    ' The listed types, enums, primitives and arrays are treated as leaf values;
                    ' any other type is handled as a nested object whose own properties are
                    ' written.
                    If Not prop.PropertyType.IsArray _
                            AndAlso Not prop.PropertyType.IsPrimitive _
                            AndAlso Not prop.PropertyType.IsEnum _
                            AndAlso prop.PropertyType IsNot GetType(String) _
                            AndAlso prop.PropertyType IsNot GetType(DateTime) _
                            AndAlso prop.PropertyType IsNot GetType(Date) _
                            AndAlso prop.PropertyType IsNot GetType(Decimal) _
                            AndAlso prop.PropertyType IsNot GetType(Guid) Then


                        'iterate and skip arrays like a[]
                        If prop.PropertyType.GetInterface(GetType(IEnumerable(Of )).FullName) IsNot Nothing Then
                            Continue For
                        End If

                        ' Nested names are dotted, e.g. property Left of child Margins becomes
                        ' "Margins.Left", and deeper levels add further segments.
                        Dim prefixObjectNew As String = If(prefixObject = "", prop.Name, prefixObject & "." & prop.Name)
                        Dim objWithDefaultVal As Object = Nothing

                        If objWithDefaultValues IsNot Nothing Then
                            ' The matching child of the defaults object is passed down, so nested
                            ' comparisons use the same defaults tree.
                            objWithDefaultVal = prop.GetValue(objWithDefaultValues, Nothing)

                        End If
                        ' A failing nested call returns "", so only that subtree is lost from the
                        ' result.
                        sb.Append(GetCommandLineParametersFromObject(propVal, objWithDefaultVal, bReturnDefaultValues, prefixObjectNew))
                        Continue For
                    End If

                    ' When defaults are not requested, a value equal to its default is omitted;
                    ' the default comes from objWithDefaultValues if given, else from
                    ' DefaultValueAttribute, and with neither the value is always written.
                    If Not bReturnDefaultValues Then
                        Dim propDefaultVal As Object = Nothing
                        Dim bFoundDefault As Boolean = False
                        If objWithDefaultValues IsNot Nothing Then
                            propDefaultVal = prop.GetValue(objWithDefaultValues, Nothing)
                            bFoundDefault = True
                        Else
                            Dim ar() As DefaultValueAttribute = CType(prop.GetCustomAttributes(GetType(DefaultValueAttribute), True), DefaultValueAttribute())
                            If ar.Length > 0 Then
                                propDefaultVal = ar(0).Value
                                bFoundDefault = True
                            End If
                        End If
                        If bFoundDefault Then
                            Try
                                ' Three comparisons are tried in turn, each in its own Try so a
                                ' failing one just falls through: late-bound "=", then Equals,
                                ' then Equals after converting the default to the property type
                                ' (e.g. a default "3" on an Integer property becomes 3).
                                If propDefaultVal = propVal Then Continue For
                            Catch ex As Exception
                            End Try
                            Try
                                If propDefaultVal IsNot Nothing AndAlso propDefaultVal.Equals(propVal) Then Continue For
                            Catch ex As Exception
                            End Try
                            Try
                                If Convert.ChangeType(propDefaultVal, prop.PropertyType).Equals(prop.GetValue(obj, Nothing)) Then Continue For
                            Catch ex As Exception
                            End Try

                        End If
                    End If

                    ' Arrays are not nested objects and are never written, even when they differ
                    ' from the default.
                    If prop.PropertyType.IsArray Then Continue For

                    ' Writes " -", the optional dotted prefix, the name and ":", e.g. "
                    ' -Margins.Left:".
                    sb.Append(" -")
                    If Not String.IsNullOrEmpty(prefixObject) Then
                        sb.Append(prefixObject)
                        sb.Append(".")
                    End If
                    sb.Append(prop.Name)
                    sb.Append(":")

                    svalNew = prop.GetValue(obj, Nothing).ToString
                    ' The text is escaped as a C# literal, then any \" sequence is turned into a
                    ' doubled quote; a value containing a space is wrapped in quotes.
                    svalNew = StringFromCSharp.ToEscapedCSharpLiteral(svalNew, False)
                    svalNew = svalNew.Replace("\""", """""")
                    If svalNew.IndexOf(" ") >= 0 Then
                        sb.Append("""")
                        sb.Append(svalNew)
                        sb.Append("""")
                    Else
                        ' The check is on text, not type, so a String property holding "true" is
                        ' written as ON as well; SetObjectFromCmdLineString accepts ON/OFF for
                        ' Boolean.
                        If svalNew.ToUpper() = "TRUE" Then
                            sb.Append("ON")
                        ElseIf svalNew.ToUpper() = "FALSE" Then
                            sb.Append("OFF")
                        Else
                            sb.Append(svalNew)
                        End If
                    End If
                Catch ex As Exception

                    ' Rethrowing sends any per-property failure to the outer Catch, which discards
                    ' the whole string, not just the failing pair.
                    Throw
                End Try
            Next

            Return sb.ToString

        Catch ex As Exception
            ' Any failure at this level gives "" instead of a partial string.
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Sets the properties of an object from the command line arguments
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="cmlp"></param>
    ''' <param name="prefixObject">optional, used when recursive calls are made to treat child objects; to be used in conjunction with the default value for objWithDefaultValues</param>
    ''' <remarks></remarks>
    Public Shared Sub SetObjectFromCmdLineString(ByRef obj As Object, cmlp As CommandLineArguments,
                    Optional prefixObject As String = "")

        Dim props() As PropertyInfo
        Dim prop As PropertyInfo
        ' A Nothing cmlp or one with no arguments leaves obj unchanged.
        If If(cmlp?.Arguments?.Count, 0) = 0 Then
            Return
        End If


        props = obj.GetType.GetProperties()
        For Each prop In props
            Try

                ' Same Browsable(False) exclusion as the writer, so hidden properties are never
                ' set.
                If prop.GetCustomAttributes(GetType(BrowsableAttribute), True).Length > 0 Then
                    Dim propw As BrowsableAttribute = DirectCast(prop.GetCustomAttributes(GetType(BrowsableAttribute), True)(0), BrowsableAttribute)
                    If Not propw.Browsable Then Continue For

                End If


                ' Unlike the writer, arrays are not excluded here; they reach Case Else, which
                ' assigns neither enums nor primitives, so they are left as is.
                If Not prop.PropertyType.IsPrimitive _
                            AndAlso Not prop.PropertyType.IsEnum _
                            AndAlso prop.PropertyType IsNot GetType(String) _
                            AndAlso prop.PropertyType IsNot GetType(DateTime) _
                            AndAlso prop.PropertyType IsNot GetType(Date) _
                            AndAlso prop.PropertyType IsNot GetType(Decimal) _
                            AndAlso prop.PropertyType IsNot GetType(Guid) Then

                    ' Generic collections are skipped, as in the writer.
                    If prop.PropertyType.GetInterface(GetType(IEnumerable(Of )).FullName) IsNot Nothing Then
                        Continue For
                    End If


                    Dim propVal As Object = prop.GetValue(obj, Nothing)
                    ' A missing child object is created with its parameterless constructor even if
                    ' no argument names it; a type without one throws, and that is only logged.
                    If propVal Is Nothing Then propVal = Activator.CreateInstance(prop.PropertyType)

                    Dim prefixObjectNew As String = If(prefixObject = "", prop.Name, prefixObject & "." & prop.Name)
                    SetObjectFromCmdLineString(propVal, cmlp, prefixObjectNew)
                    ' Writing the child back is needed for new instances and for structure-typed
                    ' children, whose GetValue result is a boxed copy.
                    prop.SetValue(obj, propVal)
                    Continue For
                End If


                If prop.CanWrite Then

                    ' The key is the dotted name, e.g. "Margins.Left"; a Nothing or empty result
                    ' means no change.
                    Dim ss As String = cmlp(If(prefixObject = "", prop.Name, prefixObject & "." & prop.Name))
                    If ss IsNot Nothing AndAlso ss <> "" Then
                        ' Matching is on the simple type Name, so Integer matches "Int32";
                        ' anything unlisted goes to Case Else.
                        Select Case prop.PropertyType.Name
                            Case GetType(Integer).Name
                                ' VB's CType conversion from String throws on non-numeric text,
                                ' which the Catch below logs.
                                Dim iVal As Integer = CType(ss, Integer)
                                ' The property is set only when the value differs, so the setter
                                ' does not run for an unchanged value.
                                If prop.GetValue(obj, Nothing) <> iVal Then prop.SetValue(obj, iVal, Nothing)
                            Case GetType(Double).Name
                                Dim iVal As Double = CType(ss, Double)
                                If prop.GetValue(obj, Nothing) <> iVal Then prop.SetValue(obj, iVal, Nothing)
                            Case GetType(Decimal).Name
                                Dim iVal As Decimal = CType(ss, Decimal)
                                If prop.GetValue(obj, Nothing) <> iVal Then prop.SetValue(obj, iVal, Nothing)


                            Case GetType(DateTime).Name
                                Dim iVal As DateTime = CType(ss, DateTime)
                                If prop.GetValue(obj, Nothing) <> iVal Then prop.SetValue(obj, iVal, Nothing)
                            Case GetType(Boolean).Name
                                ' Matching is case-insensitive over 1/ON/TRUE/T and 0/OFF/FALSE/F;
                                ' any other text leaves the property unchanged without a warning.
                                ss = ss.ToUpper
                                Select Case ss
                                    Case "1", "ON", "TRUE", "T"

                                        prop.SetValue(obj, True, Nothing)

                                    Case "0", "OFF", "FALSE", "F"
                                        prop.SetValue(obj, False, Nothing)
                                End Select
                            Case GetType(String).Name
                                Dim iVal As String = ss
                                ' This reverses the C# escaping the writer applies.
                                iVal = StringFromCSharp.StringFromCSharpLiteral(iVal)    ' http://stackoverflow.com/questions/740820/parse-c-string-to-create-actual-string
                                If prop.GetValue(obj, Nothing) <> iVal Then prop.SetValue(obj, iVal, Nothing)

                            Case GetType(Guid).Name
                                ' Text that is not a valid Guid throws FormatException here, which
                                ' the Catch logs.
                                Dim iVal As Guid = New Guid(ss)

                                If CType(prop.GetValue(obj, Nothing), Guid) <> iVal Then prop.SetValue(obj, iVal, Nothing)

                            Case Else
                                ' Other types are compared by text first; enums go through
                                ' Enum.Parse and remaining primitives (e.g. Long, Single) through
                                ' Convert.ChangeType, and any other type is ignored.
                                If prop.GetValue(obj, Nothing).ToString <> CType(ss, String) Then

                                    If prop.PropertyType.IsEnum Then
                                        prop.SetValue(obj, System.Enum.Parse(prop.PropertyType, ss), Nothing)
                                    ElseIf prop.PropertyType.IsPrimitive Then
                                        prop.SetValue(obj, Convert.ChangeType(ss, prop.PropertyType), Nothing)
                                    End If
                                End If

                        End Select
                    End If

                End If
            Catch ex As Exception
                ' A failure on one property only logs a warning and the loop goes on with the
                ' rest; with a debugger attached the full exception text is logged, otherwise just
                ' its message.
                If Debugger.IsAttached Then
                    Logger.Warning("Error setting property " + prop.Name & ": " & ex.ToString, Nothing)
                Else
                    Logger.Warning("Error setting property " + prop.Name & ": " & ex.Message, Nothing)

                End If
            End Try
        Next



    End Sub

    ''' <summary>
    ''' Sets the properties of an object (not a collection) from the command line arguments. Calls the other version after creating a CommandLineArguments object.
    ''' </summary>
    ''' <param name="propO"></param>
    ''' <param name="lplPropsString"></param>
    ''' <param name="prefixObjectString">optional, used when recursive calls are made to treat child objects; to be used in conjunction with the default value for prefixObject</param>
    ''' <remarks></remarks>
    Public Shared Sub SetObjectFromCmdLineString(propO As Object, lplPropsString As String,
                                                        Optional prefixObjectString As String = "")
        ' A Nothing object or blank text is a no-op.
        If propO Is Nothing OrElse String.IsNullOrWhiteSpace(lplPropsString) Then
            Return
        End If

        ' The raw text is parsed into CommandLineArguments once, and the other overload does the
        ' property walk.
        Dim cmlp As CommandLineArguments = New CommandLineArguments(lplPropsString)

        SetObjectFromCmdLineString(propO, cmlp, prefixObjectString)
    End Sub
#End Region

End Class
End Namespace
