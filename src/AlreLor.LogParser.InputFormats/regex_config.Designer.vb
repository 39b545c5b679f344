Option Infer Off
Option Strict On

Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Xml.Serialization

'''<remarks/>
<GeneratedCodeAttribute("xsd", "2.0.50727.42")>
<Serializable()>
<DebuggerStepThrough()>
<DesignerCategoryAttribute("code")>
<XmlTypeAttribute(AnonymousType:=True)>
<XmlRootAttribute("config", Namespace:="", IsNullable:=False)>
Public Class RegexConfig

#Region "Original XSD Properties"

    Private regexField As String
    Private fieldsField As configFields

    '''<remarks/>
    Public Property regex() As String
        Get
            Return Me.regexField
        End Get
        Set
            Me.regexField = value
        End Set
    End Property

    <Description("Use this regular expression to parse fields from a full record (instead of just the first line if this is empty string)")>
    Public Property FullRecordRegExParser As String = ""

    '''<remarks/>
    <TypeConverter("AlreLor.WinForms.PropertyGrid.PropertyHelper_CommandLineParamsTypeExpander, AlreLor.WinForms")>
    Public Property fields() As configFields
        Get
            Return Me.fieldsField
        End Get
        Set
            Me.fieldsField = value
        End Set
    End Property

#End Region

End Class

'''<remarks/>
<GeneratedCodeAttribute("xsd", "2.0.50727.42")>
<Serializable()>
<DebuggerStepThrough()>
<DesignerCategoryAttribute("code")>
<XmlTypeAttribute(AnonymousType:=True)>
Public Class configFields

#Region "Original XSD Properties"

    Private fieldField As List(Of configFieldsField)

    '''<remarks/>
    <XmlElementAttribute("field")>
    Public Property field() As List(Of configFieldsField)
        Get
            Return Me.fieldField
        End Get
        Set
            Me.fieldField = value
        End Set
    End Property

#End Region

End Class

'''<remarks/>
<GeneratedCodeAttribute("xsd", "2.0.50727.42")>
<Serializable()>
<DebuggerStepThrough()>
<DesignerCategoryAttribute("code")>
<XmlTypeAttribute(AnonymousType:=True)>
<DisplayName("Data Field")>
Public Class configFieldsField

#Region "Original XSD Properties"

    Private nameField As String
    Private typeField As configFieldsFieldType
    Private formatField As String

    '''<remarks/>
    <XmlAttributeAttribute()>
    <DisplayName("Field Name")>
    Public Property name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property

    '''<remarks/>
    <XmlAttributeAttribute()>
    <DisplayName("Field Type")>
    Public Property type() As configFieldsFieldType
        Get
            Return Me.typeField
        End Get
        Set
            Me.typeField = value
        End Set
    End Property

    '''<remarks/>
    <XmlAttributeAttribute()>
    <DisplayName("Timestamp Format")>
    Public Property format() As String
        Get
            Return Me.formatField
        End Get
        Set
            Me.formatField = value
        End Set
    End Property

#End Region

End Class

'''<remarks/>
<GeneratedCodeAttribute("xsd", "2.0.50727.42")>
<Serializable()>
<XmlTypeAttribute(AnonymousType:=True)>
Public Enum configFieldsFieldType

    '''<remarks/>
    [String]

    '''<remarks/>
    [Integer]

    '''<remarks/>
    Real

    '''<remarks/>
    Timestamp
End Enum
