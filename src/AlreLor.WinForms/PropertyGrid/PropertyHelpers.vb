' Supplies property-grid helpers: type converters that decide how a nested object appears as text
' and whether it expands, and a modal UITypeEditor that opens a dialog picked by a dialog-kind
' value. Each thin PropertyHelper_* editor class fixes one dialog kind in its constructor and
' leaves the work to PropertyHelper_CommonDialogBoxes.EditValue. EditValue opens the matching
' connection-string, file, folder, property or text dialog and writes a result back only when the
' dialog returns one. Errors raised while editing go to the application exception handler instead
' of reaching the grid.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Globalization
Imports System.Text
Imports System.Windows.Forms.Design
Imports AlreLor.Utilities
Imports AlreLor.Services.UI
Imports System.Reflection



Namespace PropertyGrid

''' <summary>
''' Holds assembly-qualified type names in the "Type, Assembly" form that EditorAttribute's string
''' constructor accepts, so an editor can be named without a compile-time reference to its assembly;
''' the private constructor prevents instances.
''' </summary>
Public NotInheritable Class CommonPropertyGridEditorNames
    Private Sub New()
    End Sub

    Public Const RegexPatternEditor = "AlreLor.WinForms.RegExBuilder.PropertyGridEditor_RegularExpressionStringBuilder, AlreLor.RegExBuilder"
    Public Const RegexConfigEditor = "AlreLor.WinForms.RegExBuilder.PropertyGridEditor_RegularExpressionConfigurationBuilder, AlreLor.RegExBuilder"
End Class

''' <summary>
''' Type converter that shows an object by its split type name and lets the grid expand it into the
''' object's own properties.
''' </summary>
Public Class PropertyHelper_TypeExpander

    Inherits TypeConverter

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object

        ' The text shown ignores the object's contents: only the runtime type name is split into
        ' words, and Nothing shows as an empty cell.
        If destinationType Is GetType(String) Then
            If value Is Nothing Then
                Return ""
            End If
            Return SplitName(value.GetType.Name)
        Else
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End If

    End Function

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        If TypeOf value Is String Then
            ' An empty entry in the grid clears the property to Nothing; any other input is left
            ' to the base converter.
            If value = "" Then Return Nothing
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function


    Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, ByVal value As Object, ByVal attributes() As Attribute) As PropertyDescriptorCollection

        ' Properties are read from the instance rather than the declared type, so a derived object
        ' also shows its extra properties.
        Return TypeDescriptor.GetProperties(value, attributes)

    End Function

    ''' <summary>
    ''' Returning True makes the grid offer the expand glyph that leads to GetProperties.
    ''' </summary>
    Public Overrides Function GetPropertiesSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Inserts a space before a capital or digit that follows a lower-case letter, and before the
    ''' last capital of an acronym when a lower-case letter follows it; the first and last
    ''' characters never get a space. For example, "XMLParser" gives "XML Parser" because P sits
    ''' between L and a. "HttpClientV2" gives "Http Client V2", and the 2 stays attached because it
    ''' is the last character.
    ''' </summary>
    Private Shared Function SplitName(ByVal name As String) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To name.Length - 1
            'if it's not at the start / end
            If i > 0 And i < name.Length - 1 Then
                'if an upper-case letter or number preceded by a lower-case letter, or an upper-case letter between an upper-case and a lower-case letter
                If (Char.IsUpper(name(i)) Or Char.IsNumber(name(i))) AndAlso Char.IsLower(name(i - 1)) OrElse
                    Char.IsUpper(name(i)) AndAlso Char.IsUpper(name(i - 1)) AndAlso Char.IsLower(name(i + 1)) Then
                    'then add a space and the letter
                    sb.Append(" ")
                    sb.Append(name(i))
                    'and on to the next letter
                    Continue For
                End If
            End If
            'in all other cases, just append
            sb.Append(name(i))
        Next
        Return sb.ToString
    End Function

End Class


''' <summary>
''' Expandable converter whose text form is the object's command-line rendering; the expansion into
''' sub-properties comes from ExpandableObjectConverter itself.
''' </summary>
Public Class PropertyHelper_CommandLineParamsTypeExpander

    Inherits ExpandableObjectConverter


    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object

        If destinationType Is GetType(String) Then
            If value Is Nothing Then Return ""
            Return ToCommandLine(value)


        Else
            Return MyBase.ConvertTo(context, culture, value, destinationType)

        End If


    End Function

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object

        If TypeOf value Is String Then
            ' Follows the same clearing rule as the other converters: blank text becomes Nothing.
            If value = "" Then Return Nothing


        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function


    ''' <summary>
    ''' The same call appears in PropertyHelper_CommandLineParamsStringType, so a change to the
    ''' rendering has to be made in both places.
    ''' </summary>
    Private Shared Function ToCommandLine(o As Object) As String
        Return SerializationHelpers.GetCommandLineParametersFromObject(o, Nothing, False, "")
    End Function


End Class


''' <summary>
''' Renders text the same way as PropertyHelper_CommandLineParamsTypeExpander, but derives from
''' plain TypeConverter, so the grid shows the command line as one value that does not expand.
''' </summary>
Public Class PropertyHelper_CommandLineParamsStringType
    Inherits TypeConverter


    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object

        If destinationType Is GetType(String) Then
            If value Is Nothing Then Return ""
            Return ToCommandLine(value)


        Else
            Return MyBase.ConvertTo(context, culture, value, destinationType)

        End If


    End Function

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object

        If TypeOf value Is String Then
            If value = "" Then Return Nothing


        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function


    Private Shared Function ToCommandLine(o As Object) As String
        Return SerializationHelpers.GetCommandLineParametersFromObject(o, Nothing, False, "")
    End Function


End Class


''' <summary>
''' Each of these subclasses fixes one dialog kind in a constructor with no arguments, so the editor
''' can be created without arguments even though the base constructor needs one.
''' </summary>
Public Class PropertyHelper_SqlConnStringBuilder
    Inherits PropertyHelper_CommonDialogBoxes

    Public Sub New()
        MyBase.New(PropertyExtensionDialogTypeEnum.MsSqlServer)
    End Sub

End Class

Public Class PropertyHelper_OleDBConnStringBuilder
    Inherits PropertyHelper_CommonDialogBoxes

    Public Sub New()
        MyBase.New(PropertyExtensionDialogTypeEnum.OleDB)
    End Sub

End Class

Public Class PropertyHelper_MsSqlServerAndOleDBConnStringBuilder
    Inherits PropertyHelper_CommonDialogBoxes

    Public Sub New()
        MyBase.New(PropertyExtensionDialogTypeEnum.MsSqlServerAndOleDb)
    End Sub

End Class


Public Class PropertyHelper_AllAvailibleDataSources
    Inherits PropertyHelper_CommonDialogBoxes

    Public Sub New()
        MyBase.New(PropertyExtensionDialogTypeEnum.AllAvailibleDataSources)
    End Sub

End Class

Public Class PropertyHelper_SelectFile
    Inherits PropertyHelper_CommonDialogBoxes

    Public Sub New()
        MyBase.New(PropertyExtensionDialogTypeEnum.SelectFile)
    End Sub

End Class

Public Class PropertyHelper_SelectFiles
    Inherits PropertyHelper_CommonDialogBoxes

    Public Sub New()
        MyBase.New(PropertyExtensionDialogTypeEnum.SelectFiles)
    End Sub

End Class


Public Class PropertyHelper_SelectFolder
    Inherits PropertyHelper_CommonDialogBoxes

    Public Sub New()
        MyBase.New(PropertyExtensionDialogTypeEnum.SelectFolder)
    End Sub

End Class

Public Class PropertyHelper_SaveFile
    Inherits PropertyHelper_CommonDialogBoxes

    Public Sub New()
        MyBase.New(PropertyExtensionDialogTypeEnum.SaveFile)
    End Sub

End Class


Public Class PropertyHelper_PropertiesDialogBox
    Inherits PropertyHelper_CommonDialogBoxes

    Public Sub New()
        MyBase.New(PropertyExtensionDialogTypeEnum.PropertyDialogBox)
    End Sub

End Class

Public Class PropertyHelper_MultilineTextBox
    Inherits PropertyHelper_CommonDialogBoxes

    Public Sub New()
        MyBase.New(PropertyExtensionDialogTypeEnum.MultilineTextBox)
    End Sub

End Class

Public Class PropertyHelper_CommonDialogBoxes
    Inherits UITypeEditor

    ''' <summary>
    ''' Set once by the constructor and read by EditValue to choose the dialog.
    ''' </summary>
    Private m_SourceType As PropertyExtensionDialogTypeEnum

    Public Enum PropertyExtensionDialogTypeEnum
        MsSqlServer = 1
        OleDB = 2
        AllAvailibleDataSources = 3
        SelectFolder = 4
        SelectFile = 5
        SaveFile = 6
        SelectFiles = 7
        PropertyDialogBox = 8
        MultilineTextBox = 9
        MsSqlServerAndOleDb = 10
    End Enum

    Public Sub New(ByVal type As PropertyExtensionDialogTypeEnum)
        m_SourceType = type
    End Sub

    ''' <summary>
    ''' Modal style makes the grid show the ellipsis button that calls EditValue.
    ''' </summary>
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function


    ''' <summary>
    ''' Returns the new value when a dialog produced one and the incoming value otherwise, so
    ''' cancelling leaves the property unchanged. If the provider has no IWindowsFormsEditorService,
    ''' no dialog is shown and the value comes back as given. The service is only tested here; the
    ''' dialogs are opened through other helpers.
    ''' </summary>
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext,
                                        ByVal provider As IServiceProvider,
                                        ByVal value As Object) As Object

        'First, we test to see if we can launch an editor

        If (CType(provider.GetService(GetType(IWindowsFormsEditorService)),
                  IWindowsFormsEditorService) IsNot Nothing) Then

            Try
                Dim result As Windows.Forms.DialogResult
                Select Case m_SourceType
                    Case PropertyExtensionDialogTypeEnum.OleDB

                        ' Each connection-string case passes the current value as text, or Nothing
                        ' when it is unset, as the starting point, and keeps the old value if the
                        ' dialog returns Nothing.
                        Dim connString = CommonUiDialogs.ShowConnectionStringDialogOleDb(If(value IsNot Nothing, value.ToString(), Nothing))
                        If connString IsNot Nothing Then
                            value = connString
                        End If

                    Case PropertyExtensionDialogTypeEnum.MsSqlServer

                        Dim connString = CommonUiDialogs.ShowConnectionStringDialogMsSql(If(value IsNot Nothing, value.ToString(), Nothing))
                        If connString IsNot Nothing Then
                            value = connString
                        End If

                    Case PropertyExtensionDialogTypeEnum.MsSqlServerAndOleDb

                        Dim connString = CommonUiDialogs.ShowConnectionStringDialogMsSqlAndOleDb(If(value IsNot Nothing, value.ToString(), Nothing))
                        If connString IsNot Nothing Then
                            value = connString
                        End If

                    Case PropertyExtensionDialogTypeEnum.AllAvailibleDataSources
                        Dim connString = CommonUiDialogs.ShowConnectionStringDialogAllAvailbleProviders(If(value IsNot Nothing, value.ToString(), Nothing))
                        If connString IsNot Nothing Then
                            value = connString
                        End If

                    Case PropertyExtensionDialogTypeEnum.SelectFolder

                        ' The current value is passed as the starting folder; a Nothing result
                        ' keeps the old value.
                        Dim folder = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService).ShowChooseFolder(CStr(value),
                                                                                                                      "Please select a folder:",
                                                                                                                      True)
                        If folder IsNot Nothing Then
                            value = folder
                        End If

                    Case PropertyExtensionDialogTypeEnum.SaveFile

                        Dim filename = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService).ShowSaveFile(CStr(value),
                                                                                                                    "All files (*.*)|*.*",
                                                                                                                    Nothing,
                                                                                                                    0)
                        If filename IsNot Nothing Then
                            value = filename
                        End If

                    Case PropertyExtensionDialogTypeEnum.SelectFile


                        ' Unlike SaveFile, the open dialog does not receive the current value, so
                        ' it does not start from the existing path.
                        Dim fileName = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService).ShowOpenFile("All files (*.*)|*.*", 0, Nothing)

                        If fileName IsNot Nothing Then
                            value = fileName
                        End If


                    Case PropertyExtensionDialogTypeEnum.SelectFiles

                        ' Several selections are joined into one string with "|": a.txt and b.txt
                        ' give "a.txt|b.txt". An empty list gives an empty string, which still
                        ' replaces the value.
                        Dim files = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService).ShowOpenFiles("All files (*.*)|*.*", 0, Nothing)
                        If files IsNot Nothing Then
                            Dim sb As New StringBuilder()
                            Dim first = True
                            For Each f In files
                                If first = False Then
                                    sb.Append("|")
                                End If
                                sb.Append(f)
                                first = False
                            Next
                            value = sb.ToString()
                        End If


                    Case PropertyExtensionDialogTypeEnum.PropertyDialogBox

                        ' The object is edited in a modal property form; SelectedObject is copied
                        ' back only on OK, and the form is disposed once the dialog returns.
                        Dim frmProperty = New frmProperties()
                        frmProperty.SelectedObject = value
                        result = HelpersUI.ShowDialog(frmProperty, Windows.Forms.Form.ActiveForm)
                        If (result = DialogResult.OK) Then
                            value = frmProperty.SelectedObject
                        End If
                        frmProperty.Dispose()

                    Case PropertyExtensionDialogTypeEnum.MultilineTextBox

                        Dim multilineTextBox = New frmMultilineTextBox()
                        ' The text form starts from the current value as a string and hands back
                        ' its edited Text only on OK.
                        multilineTextBox.Text = CStr(value)
                        result = HelpersUI.ShowDialog(multilineTextBox, Windows.Forms.Form.ActiveForm)
                        If (result = DialogResult.OK) Then
                            value = multilineTextBox.Text
                        End If
                        multilineTextBox.Dispose()

                    Case Else
                        ' An unhandled kind throws here, and the Catch below reports it like any
                        ' dialog failure.
                        Throw New NotImplementedException("Property Common Dialog Helper: Not implemented ")
                End Select
            Catch ex As Exception
                ' Exceptions are reported, not rethrown, so the grid receives whatever value was
                ' assigned before the failure.
                GlobalProperties.ExceptionHandler.HandleAppException(ex)
            End Try

        End If

        Return value
    End Function

End Class

End Namespace
