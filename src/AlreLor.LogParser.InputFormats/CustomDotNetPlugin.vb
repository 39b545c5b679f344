' Compiles a C# or Visual Basic source file at run time into an in-memory assembly and uses the
' resulting object as a log parser input source. Compile reads the file, optionally wraps it in
' generated imports, namespace and class declarations, compiles it, creates an instance of the
' configured class and caches MethodInfo handles for the seven input methods. The instance lives
' in a lazily evaluated field that ResetInstance replaces, so compiling happens on first access to
' the instance and not when a setting changes. Each interface method forwards to its cached handle
' on that instance and turns plugin failures into logged, rethrown exceptions. Field and
' DataFieldConfiguration hold a field's name, type and format.
Imports System.CodeDom.Compiler
Imports System.Reflection
Imports AlreLor.DynamicObjects
Imports AlreLor.Services.Serialization
Imports AlreLor.Utilities
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Text
Imports AlreLor.TextUtils
Imports YAXLib

Public Class CustomDotNetPlugin
    Implements ILogParserInputContext

    ''' <summary>
    ''' Holds the path as entered. A relative path is resolved in Compile against a Plugins folder
    ''' under the user documents folder.
    ''' </summary>
    Private m_SourceCodeFile As String = ""

    <Category("1. Plugin settings")>
    <Description("Plugin source code")>
    <Editor("AlreLor.WinForms.PropertyGrid.PropertyHelper_SelectFile, AlreLor.WinForms", GetType(System.Drawing.Design.UITypeEditor))>
    Public Property SourceCodeFile() As String
        Get
            Return m_SourceCodeFile
        End Get
        Set(ByVal value As String)
            ' A different path discards the compiled instance, and the same path keeps it.
            ' ResetInstance runs before the new value is stored, but Compile only runs on the next
            ' Value access, so it still reads the new path.
            If m_SourceCodeFile <> value Then ResetInstance()
            m_SourceCodeFile = value
        End Set
    End Property

    ''' <summary>
    ''' Its Value is the compiled plugin object, or Nothing while no source path is set. A Lazy
    ''' built from a factory like this caches an exception thrown by that factory, so after a failed
    ''' compile every access rethrows the same error until ResetInstance installs a fresh Lazy.
    ''' </summary>
    Private m_InstanceProperties As Lazy(Of Object) = Nothing

    ''' <summary>
    ''' Only installs a new Lazy and compiles nothing here. Compile runs on the first read of Value,
    ''' from InstanceProperties or from any of the input methods.
    ''' </summary>
    Public Sub ResetInstance()
        m_InstanceProperties = New Lazy(Of Object)(Function()
                                                       Try
                                                           Return Compile()
                                                       Catch ex As Exception
                                                           ' The error is shown to the user and then rethrown,
                                                           ' so the caller still sees the failure.
                                                           MsgBox("ERROR COMPILING CUSTOM PLUGIN: " + vbCrLf + ex.Message)
                                                           Throw ex
                                                       End Try
                                                   End Function)
    End Sub

    ''' <summary>
    ''' Instance of the plugin properties
    ''' </summary>
    <Editor("AlreLor.WinForms.PropertyGrid.PropertyHelper_PropertiesDialogBox, AlreLor.WinForms", GetType(System.Drawing.Design.UITypeEditor))>
    <Description("Plugin instance properties. IMPORTANT: If debug mode is set to TRUE, these properties will always be set to default values on each run since in debug mode the plugin script is compiled on each run while in no debug mode it will be compiled once and these properties will be saved and serialized. The assumption is that in debug mode the script is still under development so the properties can be set and debugged from the script.")>
    <YAXSerializableField>
    Public ReadOnly Property InstanceProperties() As Object
        Get
            ' Reading this triggers the compile on first access. It returns the plugin class
            ' instance itself, so its public properties are the ones edited and serialized.
            Return m_InstanceProperties.Value
        End Get
    End Property

    ''' <summary>
    ''' if true plugin is compiled on every run and compile and runtime error messages displayed. If not - plugin is compiled once and ran in memory. 
    ''' </summary>
    <Category("1. Plugin settings")>
    <Description("Compile the source code on each run and display compile and runtime error messages.")>
    Public Property DebugMode As Boolean = True

    ''' <summary>
    ''' Referenced in both modes, along with any assemblies found in the Plugins folder and
    ''' LplInputFormats.dll beside the executable.
    ''' </summary>
    <Category("2. Advanced")>
    Public Property Assemblies() As String() = {"System.dll", "System.Core.dll", "System.Xml.dll", "System.Data.dll",
                                                "System.ServiceModel.dll", "System.Xml.Linq.dll", "System.Data.Linq.dll"}
    ''' <summary>
    ''' Only used in simple mode, where each entry becomes an Imports or using line in the generated
    ''' header.
    ''' </summary>
    <Category("2. Advanced")>
    Public Property [Imports]() As String() = {"System", "System.Xml", "System.Data", "System.Collections", "System.Collections.Generic", "System.Linq",
                                         "System.Data.Linq", "Microsoft.VisualBasic",
                                         "AlreLor", "AlreLor.LogParser.InputFormats"}


    <Category("2. Advanced")>
    <Description("If True the class is auto-generated around the code (just add ILogParserInputContext methods). If False, full code with namespace, class and called method should be build (useful for complex code with a lot of functions).")>
    <DefaultValue(True)>
    Public Property SimpleMode As Boolean = True
    ''' <summary>
    ''' Compile creates the instance from Namespace and ClassName joined with a dot. When SimpleMode
    ''' is False, these must match the namespace and class written in the source file.
    ''' </summary>
    <Category("2. Advanced")>
    <DefaultValue("LplDotNetDataSource")>
    Public Property [Namespace] As String = "LplDotNetDataSource"
    <Category("2. Advanced")>
    <DefaultValue("CustomDotNetPluginClass")>
    Public Property ClassName As String = "CustomDotNetPluginClass"
    ''' <summary>
    ''' When this is False, a compile that yields only warnings still succeeds.
    ''' </summary>
    <Category("2. Advanced")>
    <DefaultValue(False)>
    Public Property TreatWarningsAsErrors As Boolean = False

    ''' <summary>
    ''' Installs the first Lazy, so InstanceProperties and the input methods never read an unset
    ''' field.
    ''' </summary>
    Sub New()
        ResetInstance()
    End Sub

    ''' <summary>
    ''' Returns the plugin instance, or Nothing when no source path is set. It throws on an
    ''' unreadable file, a wrong extension, compile errors, a missing class or any missing input
    ''' method. Along the way it fills the seven MethodInfo fields that the input methods use.
    ''' </summary>
    Function Compile() As Object
        If String.IsNullOrWhiteSpace(m_SourceCodeFile) Then Return Nothing
        ' These are cleared only once the path is known to be non-blank, and before anything can
        ' fail. A failed compile therefore leaves no handle that points to an earlier instance.
        m_OpenInputMethodInfo = Nothing
        m_GetFieldCountMethodInfo = Nothing
        m_GetFieldNameMethodInfo = Nothing
        m_GetFieldTypeMethodInfo = Nothing
        m_ReadRecordMethodInfo = Nothing
        m_GetValueMethodInfo = Nothing
        m_CloseInputMethodInfo = Nothing

        Dim fullFileName As String = SourceCodeFile
        ' A relative name such as "parser.vb" becomes UserDocsFolder\Plugins\parser.vb, but only
        ' when an application context provider is registered. Otherwise the name stays relative,
        ' and ReadAllText resolves it against the current directory.
        If Not System.IO.Path.IsPathRooted(fullFileName) Then
            If ServiceProviders.Instance.GetProviderOrNull(Of Services.RunningApplication.IAppContext) IsNot Nothing Then
                fullFileName = IO.Path.Combine(CommonServiceProviders.AppContext.UserDocsFolder, "Plugins", fullFileName)
            End If
        End If
        Dim code = IO.File.ReadAllText(fullFileName)

        Dim options = New Dictionary(Of [String], [String])
        ' Passes the CompilerVersion option to the CodeDom provider for either language.
        options.Add("CompilerVersion", "v4.0")

        Dim provider As CodeDomProvider = Nothing
        Dim IsVB As Boolean = False
        ' The language is chosen from the extension of SourceCodeFile as entered,
        ' case-insensitively. Any other extension throws here, and the Lazy wrapper reports that.
        If SourceCodeFile.ToUpper.EndsWith(".CS") Then
            IsVB = False
            provider = CodeDomProvider.CreateProvider("CSharp", options)
        ElseIf SourceCodeFile.ToUpper.EndsWith(".VB") Then
            IsVB = True
            provider = CodeDomProvider.CreateProvider("VisualBasic", options)
        Else
            Throw New Exception("Source file must have a .cs or .vb extension")
        End If

        Dim cp As CompilerParameters = VBEvalProvider.GetDefaultCompilerParameters()
        ' A failure while adding assemblies from the Plugins folder is only logged as a warning,
        ' so compiling goes on with the other references.
        Try
            Dim pluginsFolder = ServiceProviders.Instance.GetProviderOrNull(Of Services.RunningApplication.IAppContext)?.UserDocsFolder
            If Not String.IsNullOrWhiteSpace(pluginsFolder) Then
                pluginsFolder = IO.Path.Combine(pluginsFolder, "Plugins")
                VBEvalProvider.AddExternalAssembliesFromTheFolder(cp, pluginsFolder)
            End If
        Catch ex As Exception
            CommonServiceProviders.Logger.Warning("Error adding reference assemblies to compiler", ex)
        End Try
        For Each assembly In Assemblies
            VBEvalProvider.AddRefferenceAssemly(cp, assembly)
        Next
        ' References the assembly beside the running executable, so plugin code can use the types
        ' defined there.
        VBEvalProvider.AddRefferenceAssemly(cp, IO.Path.Combine(IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath), "LplInputFormats.dll"))

        Dim codeToRun As New StringBuilder("")
        Dim CodeOffset = 0
        ' The file is compiled as written. CodeOffset stays 0, so error line numbers already match
        ' the user's file.
        If SimpleMode = False Then
            codeToRun.Append(code)
        Else
            If IsVB Then
                For Each importName In [Imports]
                    codeToRun.Append("Imports ")
                    codeToRun.AppendLine(importName)
                Next
                codeToRun.Append("Namespace ")
                codeToRun.AppendLine([Namespace])
                codeToRun.Append("Class ")
                codeToRun.AppendLine(ClassName)

                ' Counts the generated header lines so compiler line numbers can be mapped
                ' back to the user's file. Each appended line ends in a line break, so the
                ' split yields one more part than there are lines. With the default ten
                ' Imports plus the namespace and class lines, that is 13 parts and an offset
                ' of 12.
                CodeOffset = codeToRun.ToString.Split(vbCrLf).Length - 1

                codeToRun.AppendLine(code)
                codeToRun.Append("End Class " + vbCrLf)
                codeToRun.Append("End Namespace" + vbCrLf)
            Else
                For Each importName In [Imports]
                    codeToRun.Append("using ")
                    codeToRun.AppendLine(importName + ";")
                Next
                codeToRun.Append("namespace ")
                codeToRun.Append([Namespace])
                codeToRun.AppendLine(" {")
                codeToRun.Append("public class ")
                codeToRun.Append(ClassName)
                codeToRun.AppendLine(" {")
                ' Same count as in the Visual Basic branch. Each using, the namespace line and the
                ' class line take one line, so the default ten imports again give an offset of 12.
                CodeOffset = codeToRun.ToString.Split(vbCrLf).Length - 1
                codeToRun.AppendLine(code)
                ' The two closing braces end the generated class and namespace that were opened in
                ' the header.
                codeToRun.AppendLine("} // end class")
                codeToRun.Append("} // end namespace")
            End If
        End If

        Dim codeText = codeToRun.ToString
        ' The final text goes through ProcessImportText with the line comment marker of the
        ' language: an apostrophe for Visual Basic and two slashes for C#.
        codeText = TextHelpers.ProcessImportText(codeText, If(IsVB = True, "'", "//"))
        ' The whole generated source is logged at debug level, which helps relate reported line
        ' numbers to the wrapped code.
        CommonServiceProviders.Logger.Debug("Running the following .Net script:" + vbCrLf + codeText, Nothing)

        Dim cr As CompilerResults = provider.CompileAssemblyFromSource(cp, {codeText})
        ' The provider is disposed right after compiling, since only the CompilerResults are used
        ' from here on.
        provider.Dispose()

        ' The Errors collection holds warnings as well, so the loop decides whether any entry
        ' counts as a real error.
        If cr.Errors.Count <> 0 Then
            Dim ErrorsString As New StringBuilder("Compile Errors: " + vbCrLf)
            Dim CompileError = False
            For Each er As CompilerError In cr.Errors
                If TreatWarningsAsErrors = True OrElse Not er.IsWarning Then
                    CompileError = True
                    er.Line -= CodeOffset
                    ErrorsString.AppendLine(String.Format("   {0}: Line {1} Col {2} {3}: {4}", If(er.IsWarning, "Compile Warning", "COMPILE ERROR"), er.Line, er.Column, er.ErrorNumber, er.ErrorText))
                End If
            Next

            ' If only warnings were found and TreatWarningsAsErrors is False, nothing is logged
            ' and compiling carries on to instance creation.
            If CompileError = True Then
                CommonServiceProviders.Logger.Error(ErrorsString.ToString, Nothing)
                Throw New Exception(ErrorsString.ToString + vbCrLf + "Note: scripting engine implements older versions of C# 4.0 and Visual Basic 9.0 ")
            End If
        End If

        ' CreateInstance by full type name uses the parameterless constructor and returns Nothing
        ' when no type of that name exists in the assembly.
        Dim obj As Object = cr.CompiledAssembly.CreateInstance([Namespace] + "." + ClassName)
        If obj Is Nothing Then
            Throw New NullReferenceException("Error executing DotNet script code - can't create instance of type: " + [Namespace] + "." + ClassName)
        End If
        ' GetMethod by name alone finds public methods only, and reflection throws an ambiguity
        ' error if the plugin overloads one of these names. Any missing method stops the compile
        ' with a message naming it.
        Dim ci As TypeInfo = obj.GetType
        m_OpenInputMethodInfo = ci.GetMethod("OpenInput")
        If m_OpenInputMethodInfo Is Nothing Then
            Throw New Exception("Can't find OpenInput method in type " + ci.FullName)
        End If
        m_GetFieldCountMethodInfo = ci.GetMethod("GetFieldCount")
        If m_GetFieldCountMethodInfo Is Nothing Then
            Throw New Exception("Can't find GetFieldCount method in type " + ci.FullName)
        End If
        m_GetFieldNameMethodInfo = ci.GetMethod("GetFieldName")
        If m_GetFieldNameMethodInfo Is Nothing Then
            Throw New Exception("Can't find GetFieldName method in type " + ci.FullName)
        End If
        m_GetFieldTypeMethodInfo = ci.GetMethod("GetFieldType")
        If m_GetFieldTypeMethodInfo Is Nothing Then
            Throw New Exception("Can't find GetFieldType method in type " + ci.FullName)
        End If
        m_ReadRecordMethodInfo = ci.GetMethod("ReadRecord")
        If m_ReadRecordMethodInfo Is Nothing Then
            Throw New Exception("Can't find ReadRecord method in type " + ci.FullName)
        End If
        m_GetValueMethodInfo = ci.GetMethod("GetValue")
        If m_GetValueMethodInfo Is Nothing Then
            Throw New Exception("Can't find GetValue method in type " + ci.FullName)
        End If
        m_CloseInputMethodInfo = ci.GetMethod("CloseInput")
        If m_CloseInputMethodInfo Is Nothing Then
            Throw New Exception("Can't find CloseInput method in type " + ci.FullName)
        End If
        Return obj
    End Function

    ''' <summary>
    ''' Set only by Compile and shared by all the input methods. They match only the instance that
    ''' the same compile produced and stored in the Lazy.
    ''' </summary>
    Private m_OpenInputMethodInfo As MethodInfo = Nothing
    Private m_GetFieldCountMethodInfo As MethodInfo = Nothing
    Private m_GetFieldNameMethodInfo As MethodInfo = Nothing
    Private m_GetFieldTypeMethodInfo As MethodInfo = Nothing
    Private m_ReadRecordMethodInfo As MethodInfo = Nothing
    Private m_GetValueMethodInfo As MethodInfo = Nothing
    Private m_CloseInputMethodInfo As MethodInfo = Nothing

    Public Sub OpenInput(ByVal from As String) Implements ILogParserInputContext.OpenInput
        Try
            ' In debug mode every OpenInput recompiles the source, so instance properties return
            ' to their defaults on each run. Otherwise it recompiles only when no instance exists,
            ' for example after the path was blank. If the path is still blank, the value stays
            ' Nothing and the null-conditional call below does nothing.
            If DebugMode OrElse m_InstanceProperties.Value Is Nothing Then
                ResetInstance()
            End If
            Dim instance = m_InstanceProperties.Value
            ' The null-conditional call skips the invoke when no handle was found, so OpenInput
            ' does nothing instead of failing.
            m_OpenInputMethodInfo?.Invoke(instance, New Object() {from})
        Catch ex As Exception
            ' Reflection wraps an exception thrown inside the plugin in a
            ' TargetInvocationException. Unwrapping it shows the plugin's own message, and the
            ' rethrown exception carries its full text, stack included.
            If ex.InnerException IsNot Nothing Then ex = ex.InnerException
            If DebugMode Then CommonServiceProviders.MessageBox.ShowError("Runtime Error in OpenInput method: " + ex.Message, "")
            CommonServiceProviders.Logger.Error("Runtime Error in OpenInput method: " + ex.Message, Nothing)
            Throw New Exception(ex.ToString)
        End Try
    End Sub

    Public Function GetFieldCount() As Integer Implements ILogParserInputContext.GetFieldCount
        Try
            ' With no handle, the null-conditional call yields Nothing, which converts to 0, so
            ' the source then reports zero fields.
            Dim res As Integer = m_GetFieldCountMethodInfo?.Invoke(Me.m_InstanceProperties.Value, Nothing)
            Return res
        Catch ex As Exception
            If ex.InnerException IsNot Nothing Then ex = ex.InnerException
            If DebugMode Then CommonServiceProviders.MessageBox.ShowError("Runtime Error in GetFieldCount method: " + ex.Message, "")
            CommonServiceProviders.Logger.Error("Runtime Error in GetFieldCount method: " + ex.ToString, Nothing)
            Throw New Exception(ex.ToString)
        End Try
    End Function

    Public Function GetFieldName(ByVal index As Integer) As String Implements ILogParserInputContext.GetFieldName
        Try
            ' With no handle, the null-conditional call returns Nothing as the field name.
            Dim res As String = m_GetFieldNameMethodInfo?.Invoke(Me.m_InstanceProperties.Value, New Object() {index})
            Return res
        Catch ex As Exception
            If ex.InnerException IsNot Nothing Then ex = ex.InnerException
            If DebugMode Then CommonServiceProviders.MessageBox.ShowError("Runtime Error in GetFieldName method: " + ex.Message, "")
            CommonServiceProviders.Logger.Error("Runtime Error in GetFieldName method: " + ex.ToString, Nothing)
            Throw New Exception(ex.ToString)
        End Try
    End Function

    Public Function GetFieldType(ByVal index As Integer) As Integer Implements ILogParserInputContext.GetFieldType
        Try
            ' With no handle, the result is Nothing, which converts to type code 0.
            Dim res As Integer = m_GetFieldTypeMethodInfo?.Invoke(Me.m_InstanceProperties.Value, New Object() {index})
            Return res
        Catch ex As Exception
            If ex.InnerException IsNot Nothing Then ex = ex.InnerException
            If DebugMode Then CommonServiceProviders.MessageBox.ShowError("Runtime Error in GetFieldType method: " + ex.Message, "")
            CommonServiceProviders.Logger.Error("Runtime Error in GetFieldType method: " + ex.ToString, Nothing)
            Throw New Exception(ex.ToString)
        End Try
    End Function

    Public Function ReadRecord() As Boolean Implements ILogParserInputContext.ReadRecord
        Try
            ' There is no null-conditional call here, so a missing handle raises a
            ' NullReferenceException. The handler below reports it as a runtime error like any
            ' plugin failure.
            Dim res As Boolean = m_ReadRecordMethodInfo.Invoke(Me.m_InstanceProperties.Value, Nothing)
            Return res
        Catch ex As Exception
            If ex.InnerException IsNot Nothing Then ex = ex.InnerException
            If DebugMode Then CommonServiceProviders.MessageBox.ShowError("Runtime Error in ReadRecord method: " + ex.Message, "")
            CommonServiceProviders.Logger.Error("Runtime Error in ReadRecord method: " + ex.ToString, Nothing)
            Throw New Exception(ex.ToString)
        End Try
    End Function

    Public Function GetValue(ByVal index As Integer) As Object Implements ILogParserInputContext.GetValue
        Try
            ' The plugin's value is returned as it is, with no conversion to the declared field
            ' type.
            Dim res = m_GetValueMethodInfo.Invoke(Me.m_InstanceProperties.Value, New Object() {index})
            Return res
        Catch ex As Exception
            If ex.InnerException IsNot Nothing Then ex = ex.InnerException
            If DebugMode Then CommonServiceProviders.MessageBox.ShowError("Runtime Error in GetValue method: " + ex.Message, "")
            CommonServiceProviders.Logger.Error("Runtime Error in GetValue method: " + ex.ToString, Nothing)
            Throw New Exception(ex.ToString)
        End Try
    End Function

    Public Sub CloseInput(ByVal abort As Boolean) Implements ILogParserInputContext.CloseInput
        Try
            ' The abort flag is passed through unchanged to the plugin's CloseInput.
            m_CloseInputMethodInfo.Invoke(Me.m_InstanceProperties.Value, New Object() {abort})
        Catch ex As Exception
            If ex.InnerException IsNot Nothing Then ex = ex.InnerException
            If DebugMode Then CommonServiceProviders.MessageBox.ShowError("Runtime Error in CloseInput method: " + ex.Message, "")
            CommonServiceProviders.Logger.Error("Runtime Error in CloseInput method: " + ex.ToString, Nothing)
            Throw New Exception(ex.ToString)
        End Try
    End Sub

    Public Function GetInputTypeCode() As String Implements ILogParserInputContext.GetInputTypeCode
        ' A fixed identifier, the same for every plugin whatever source it compiles.
        Return "CustomPlugin"
    End Function
End Class

''' <summary>
''' A mutable description of one field: its name, type and format, plus a slot for a value.
''' </summary>
Class Field
    Private _name As String
    Private _type As FieldType
    Private _value As Object
    Private _format As String

    Public Sub New(ByVal name As String, ByVal type As FieldType, ByVal format As String)
        _name = name
        _type = type
        _format = format
    End Sub

    ''' <summary>
    ''' The type is mapped through the ConfigType setter. A config value with no matching case
    ''' leaves _type at FieldType's default zero value.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal type As configFieldsFieldType, ByVal format As String)
        _name = name
        ConfigType = type
        _format = format
    End Sub

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property Type() As FieldType
        Get
            Return _type
        End Get
        Set(ByVal value As FieldType)
            _type = value
        End Set
    End Property

    Public ReadOnly Property TypeName() As String
        Get
            ' The "G" format gives the enum member name, or the number if no member has that
            ' value.
            Return _type.ToString("G")
        End Get
    End Property

    Public WriteOnly Property ConfigType() As configFieldsFieldType
        Set(ByVal value As configFieldsFieldType)
            ' Only the four listed values change _type, and any other value leaves the previous
            ' type in place.
            Select Case value
                Case configFieldsFieldType.[Integer]
                    _type = FieldType.[Integer]
                    Exit Select
                Case configFieldsFieldType.Real
                    _type = FieldType.Real
                    Exit Select
                Case configFieldsFieldType.[String]
                    _type = FieldType.[String]
                    Exit Select
                Case configFieldsFieldType.Timestamp
                    _type = FieldType.Timestamp
                    Exit Select
            End Select
        End Set
    End Property

    Public ReadOnly Property TypeNumber() As Integer
        Get
            ' Returns the numeric value behind the enum member rather than its name.
            Return DirectCast(_type, Integer)
        End Get
    End Property

    Public Property Value() As Object
        Get
            Return _value
        End Get
        Set(ByVal value As Object)
            _value = value
        End Set
    End Property

    Public Property Format() As String
        Get
            Return _format
        End Get
        Set(ByVal value As String)
            _format = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' The three parts are separated by bare line feeds, not CR LF.
        Return String.Format("Name: {0}" + vbLf + "Type: {1}" + vbLf + "Format: {2}", _name, _type.ToString("G"), _format)
    End Function
End Class


''' <summary>
''' Settings for one data field, stored as XML attributes and shown in a property grid under the
''' display names given here.
''' </summary>
<DisplayName("Data Field")>
Public Class DataFieldConfiguration

    ''' <summary>
    ''' Each new instance gets "DataField" followed by the first three hex digits of a new GUID in
    ''' upper case, for example "DataField7C2". Names are random, so two instances can share one,
    ''' though it is unlikely.
    ''' </summary>
    Private nameField As [String] = "DataField" + Guid.NewGuid().ToString("N").Substring(0, 3).ToUpper()

    Private typeField As configFieldsFieldType

    ''' <summary>
    ''' Per its display name, this holds the format string used for timestamp fields.
    ''' </summary>
    Private formatField As [String]

    <System.Xml.Serialization.XmlAttribute()>
    <DisplayName("Field Name")>
    Public Property name() As [String]
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute()>
    <DisplayName("Field Type")>
    Public Property type() As configFieldsFieldType
        Get
            Return Me.typeField
        End Get
        Set
            Me.typeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute()>
    <DisplayName("Timestamp Format")>
    Public Property format() As [String]
        Get
            Return Me.formatField
        End Get
        Set
            Me.formatField = value
        End Set
    End Property
End Class
