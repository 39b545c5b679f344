' Round-trip tests for SerializationHelpers. One dumps an object to text and reads it back into a
' new instance. One recreates a ConcurrentDictionary of mixed values from its type alone. One
' turns an object into command-line switches and parses them back. SampleOptions and InnerOptions
' supply the cases the helpers must carry: markup characters in strings, booleans, doubles, dates,
' enums, a property with a DefaultValue attribute, a nested object, a list and a dictionary.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports AlreLor.Utilities

Public Class InnerOptions
    Public Property Separator As String = ","
    Public Property Limit As Integer = 10
End Class

Public Class SampleOptions
    Public Property Name As String = ""
    Public Property Enabled As Boolean
    Public Property Ratio As Double
    Public Property Started As DateTime
    Public Property Kind As DayOfWeek
    ''' <summary>
    ''' Days starts at the value its DefaultValue attribute names, which is why the command-line
    ''' test expects no -Days: switch when Days is left unchanged.
    ''' </summary>
    <DefaultValue(7)>
    Public Property Days As Integer = 7
    Public Property Inner As New InnerOptions
    Public Property Tags As New List(Of String)
    Public Property Map As New Dictionary(Of String, String)
End Class

Public Class SerializationTests

    <Fact>
    Public Sub DumpAndSetObjectRoundTrip()
        ' The name holds <, > and &, and the inner separator is a tab, so the dump must carry
        ' these characters and give them back unchanged.
        Dim source As New SampleOptions With {.Name = "a <b> & c", .Enabled = True, .Ratio = 1.25, .Started = New DateTime(2024, 5, 6, 7, 8, 9),
                                              .Kind = DayOfWeek.Friday, .Inner = New InnerOptions With {.Separator = vbTab, .Limit = 3}}
        source.Tags.AddRange({"x", "y"})
        source.Map("k") = "v"
        Dim xml = SerializationHelpers.DumpObject(source)

        Dim target As Object = New SampleOptions()
        SerializationHelpers.SetObject(target, xml)
        Dim t = DirectCast(target, SampleOptions)
        Assert.Equal(source.Name, t.Name)
        Assert.True(t.Enabled)
        Assert.Equal(1.25, t.Ratio)
        Assert.Equal(source.Started, t.Started)
        Assert.Equal(DayOfWeek.Friday, t.Kind)
        Assert.Equal(vbTab, t.Inner.Separator)
        Assert.Equal(3, t.Inner.Limit)
        Assert.Equal({"x", "y"}, t.Tags)
        Assert.Equal("v", t.Map("k"))
    End Sub

    <Fact>
    Public Sub StateDictionaryRoundTrip()
        Dim state As New ConcurrentDictionary(Of String, Object)
        state("n") = 42
        state("s") = "text"
        state("list") = New List(Of String) From {"a", "b"}
        state("map") = New Dictionary(Of String, String) From {{"x", "1"}}
        state("opts") = New InnerOptions With {.Limit = 5}
        ' Only the target type is given when reading back, so each value must return as its
        ' original type: Integer 42, List(Of String), Dictionary and an InnerOptions instance. The
        ' casts below throw otherwise.
        Dim back = DirectCast(SerializationHelpers.CreateObject(GetType(ConcurrentDictionary(Of String, Object)), SerializationHelpers.DumpObject(state)), ConcurrentDictionary(Of String, Object))
        Assert.Equal(42, back("n"))
        Assert.Equal("text", back("s"))
        Assert.Equal({"a", "b"}, DirectCast(back("list"), List(Of String)))
        Assert.Equal("1", DirectCast(back("map"), Dictionary(Of String, String))("x"))
        Assert.Equal(5, DirectCast(back("opts"), InnerOptions).Limit)
    End Sub

    <Fact>
    Public Sub CommandLineRoundTrip()
        SetUpServices()
        Dim source As New SampleOptions With {.Name = "two words", .Enabled = True, .Ratio = 2.5, .Kind = DayOfWeek.Monday,
                                              .Inner = New InnerOptions With {.Separator = vbTab, .Limit = 20}}
        ' The expected switches show the format: a true boolean becomes ON, a value with a space
        ' is quoted, and Days, left at its DefaultValue of 7, is left out.
        Dim cmd = SerializationHelpers.GetCommandLineParametersFromObject(source)
        Assert.Contains("-Enabled:ON", cmd)
        Assert.Contains("-Name:""two words""", cmd)
        Assert.DoesNotContain("-Days:", cmd)

        Dim target As New SampleOptions()
        ' Parsing must also reach the nested Inner object, whose tab separator and limit of 20 are
        ' checked below.
        SerializationHelpers.SetObjectFromCmdLineString(target, cmd)
        Assert.Equal("two words", target.Name)
        Assert.True(target.Enabled)
        Assert.Equal(2.5, target.Ratio)
        Assert.Equal(DayOfWeek.Monday, target.Kind)
        Assert.Equal(vbTab, target.Inner.Separator)
        Assert.Equal(20, target.Inner.Limit)
    End Sub
End Class
