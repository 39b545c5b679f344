' Reflection helpers that read, write and invoke instance members whatever their visibility,
' remove every handler from an event, and deep-copy objects by serialization.
' ClearEventInvocations uses GetEventField to find an event's backing field. For events stored in
' a component's Events list, it uses GetHiddenProperty to reach that list. Each lookup starts from
' the object's runtime type.
Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Extensions
    Public Module ObjectExtension

        <Extension()>
        Public Function GetHiddenProperty(Of t)(obj As Object, name As String) As t
            Dim binding As BindingFlags =
                    BindingFlags.Instance Or
                    BindingFlags.Public Or
                    BindingFlags.NonPublic
            Dim type As Type = obj.GetType()
            ' A field is tried first, then a property of the same name. If neither exists the
            ' result is Nothing, the default of t.
            Dim field As FieldInfo = type.GetField(name, binding)
            If Not field Is Nothing Then
                Return CType(field.GetValue(obj), t)
            Else
                Dim prop As PropertyInfo = type.GetProperty(name, binding)
                If Not prop Is Nothing Then
                    Return CType(prop.GetValue(obj, Nothing), t)
                Else
                    Return Nothing
                End If
            End If
        End Function

        <Extension()>
        Public Sub SetHiddenProperty(obj As Object, name As String, value As Object)
            Dim binding As BindingFlags =
                    BindingFlags.Instance Or
                    BindingFlags.Public Or
                    BindingFlags.NonPublic
            Dim type As Type = obj.GetType()
            Dim field As FieldInfo = type.GetField(name, binding)
            ' When both a field and a property have that name, both are set. A name that matches
            ' neither is ignored silently.
            If Not field Is Nothing Then
                field.SetValue(obj, value)
            End If
            Dim prop As PropertyInfo = type.GetProperty(name, binding)
            If Not prop Is Nothing Then
                prop.SetValue(obj, value, Nothing)
            End If
        End Sub

        <Extension()>
        Public Function CallHiddenMethod(Of t)(obj As Object, name As String, ParamArray param() As Object) As t
            Dim binding As BindingFlags =
                    BindingFlags.Instance Or
                    BindingFlags.Public Or
                    BindingFlags.NonPublic

            Dim type As Type = obj.GetType()

            ' The method is found by name alone, so an overloaded name raises
            ' AmbiguousMatchException. Invoke's result is converted to t on return.
            Dim field As MethodInfo = type.GetMethod(name, binding)
            Return field.Invoke(obj, param)
        End Function

        <Extension()>
        Public Sub CallHiddenSub(obj As Object, name As String, ParamArray param() As Object)
            Dim binding As BindingFlags =
                    BindingFlags.Instance Or
                    BindingFlags.Public Or
                    BindingFlags.NonPublic

            Dim type As Type = obj.GetType()

            Dim field As MethodInfo = type.GetMethod(name, binding)
            field.Invoke(obj, param)
        End Sub

        <Extension()>
        Public Sub ClearEventInvocations(obj As Object, eventName As String)
            Dim fi As Reflection.FieldInfo = GetEventField(obj.GetType, eventName)
            If fi Is Nothing Then Return
            ' A field of delegate type holds the handlers directly and is set to Nothing at the
            ' end. A static non-delegate field is only a lookup key.
            If fi.IsStatic AndAlso Not GetType([Delegate]).IsAssignableFrom(fi.FieldType) Then
                ' A static key field (EVENT_X) is the key into the instance's Events list; clear
                ' that entry only.
                Dim list As System.ComponentModel.EventHandlerList = GetHiddenProperty(Of System.ComponentModel.EventHandlerList)(obj, "Events")
                If list IsNot Nothing Then list(fi.GetValue(Nothing)) = Nothing
                Return
            End If
            fi.SetValue(obj, Nothing)
        End Sub

        <Extension()>
        Public Function GetEventField(type As Type, eventName As String) As Reflection.FieldInfo
            Dim field As Reflection.FieldInfo = Nothing
            ' Walks from the given type up through its base types and returns the first match. At
            ' each level a field with the event's own name is preferred over the key form, so
            ' "Click" tries Click, then EVENT_CLICK.
            While type IsNot Nothing

                '// Find events defined as field
                field = type.GetField(eventName, Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                If field IsNot Nothing Then Exit While

                '// Find events defined as property { add; remove; }
                field = type.GetField("EVENT_" + eventName.ToUpper(), Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                If field IsNot Nothing Then Exit While
                type = type.BaseType
            End While
            ' Nothing when no level has either field.
            Return field
        End Function

        <Extension()>
        Public Function DeepClone(Of T)(obj As T) As T
            ' Serializing to memory and reading it back yields a separate object graph. Every
            ' object in the graph must be serializable, or Serialize throws.
            Using ms As MemoryStream = New MemoryStream
                Dim bf As BinaryFormatter = New BinaryFormatter
                bf.Serialize(ms, obj)
                ms.Position = 0
                Return CType(bf.Deserialize(ms), T)
            End Using
        End Function

    End Module
End Namespace
