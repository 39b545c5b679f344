' Compiles Visual Basic source at run time and runs it, returning its result. The shared helpers
' build one CompilerParameters that references framework libraries, every loaded non-dynamic
' assembly and any DLLs beside the host assemblies. That set is taken once per instance in the
' constructor. Eval wraps a snippet in a generated class unless full-code mode is set, compiles it
' in memory, then either keeps the compiler errors with their line numbers shifted back to the
' snippet, or creates EvalRunTime and invokes EvaluateIt.
Imports System.CodeDom.Compiler
Imports System.Reflection
Imports System.Text
Imports AlreLor.CommonServiceProviders

Namespace Utilities
''' <summary>
''' Code Parser
''' </summary>
Public Class VBEvalProvider


#Region " Instance Variables "
    ''' <summary>
    ''' Filled by the constructor with GetDefaultCompilerParameters and reused by every Eval call on
    ''' this instance.
    ''' </summary>
    Public Property CompilerParameters As CompilerParameters = Nothing
    ''' <summary>
    ''' Written as Imports lines above the snippet, only when full-code mode is off.
    ''' </summary>
    Public Property [Imports] As List(Of String) = New List(Of String) From {"System", "System.Xml", "System.Data", "System.Linq", "System.Data.Linq", "Microsoft.VisualBasic", "Microsoft.VisualBasic.Interaction", "AlreLor"}

    ''' <summary>
    ''' Cleared at the start of each Eval, but after a failed compile the property points at the
    ''' compiler's own collection instead.
    ''' </summary>
    Private m_oCompilerErrors As CompilerErrorCollection = New CompilerErrorCollection
    Public Property CompilerErrors() As CompilerErrorCollection
        Get
            Return m_oCompilerErrors
        End Get
        Set(value As CompilerErrorCollection)
            m_oCompilerErrors = value
        End Set
    End Property

    ''' <summary>
    ''' When True, Eval compiles vbCode exactly as given, so the code must itself declare
    ''' AlreLor.ScriptingServices.EvalRunTime with an EvaluateIt method.
    ''' </summary>
    Private m_ProvideFullCode As Boolean = False

#End Region

#Region " Methods "
    Public Shared Function GetDefaultCompilerParameters() As CompilerParameters
        Dim params As Object = New CompilerParameters()

        ' The framework libraries are added first, so a loaded assembly with the same file name is
        ' later skipped by the duplicate check.
        AddRefferenceAssemly(params, "System.dll")
        AddRefferenceAssemly(params, "System.Xml.dll")
        AddRefferenceAssemly(params, "System.Data.dll")
        AddRefferenceAssemly(params, "System.Core.dll")
        AddRefferenceAssemly(params, "System.Windows.Forms.dll")
        AddRefferenceAssemly(params, "Microsoft.VisualBasic.dll")
        AddRefferenceAssemly(params, "System.ServiceModel.dll")

        AddRefferenceAssemly(params, "System.Data.Linq.dll")

        Try
            For Each asm In AppDomain.CurrentDomain.GetAssemblies()
                Try
                    If (Not asm.IsDynamic) Then
                        Dim location = ""
                        ' GAC assemblies are given by file name, which the compiler finds in the
                        ' framework folder; any other GAC assembly is given by its path.
                        If (asm.GlobalAssemblyCache) Then
                            location = asm.GetName().Name & ".dll"
                            ' This falls back to the full path when the file name is not in the
                            ' runtime folder, because the compiler could not resolve the bare
                            ' name.
                            If Not IO.File.Exists(IO.Path.Combine(Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory(), location)) Then location = asm.Location
                        Else
                            location = asm.Location
                        End If
                        AddRefferenceAssemly(params, location)
                    End If
                Catch ex As Exception
                    Logger.Warning($"Error adding the assembly '{asm.FullName}' to compile references", ex)
                End Try
            Next
        Catch ex As Exception
            Logger.Warning("Error adding reference assemblies to compiler", ex)
        End Try

        ' GetEntryAssembly can be Nothing, and the calling assembly is whichever assembly called
        ' this shared method.
        For Each asm In {Assembly.GetEntryAssembly(), Assembly.GetCallingAssembly(), Assembly.GetExecutingAssembly()}
            If asm Is Nothing Then Continue For

            'Include the executing assembly
            params.ReferencedAssemblies.Add(asm.Location)

            Try
                Dim extAssemblyLocation = System.IO.Path.GetDirectoryName(asm.Location)
                ' This scans the host assembly's folder and all its subfolders for DLLs.
                AddExternalAssembliesFromTheFolder(params, extAssemblyLocation)
            Catch ex As Exception
                'log something and try the next assembly...
                Logger.Warning("Error adding reference assemblies to compiler", ex)
            End Try
        Next

        Try
            ' If there is no entry assembly, the ?. yields Nothing, the directory name is Nothing,
            ' and the blank check skips this step.
            Dim appAssemblyLocation = System.IO.Path.GetDirectoryName(Assembly.GetEntryAssembly()?.Location)
            If Not String.IsNullOrWhiteSpace(appAssemblyLocation) Then
                appAssemblyLocation = System.IO.Path.Combine(appAssemblyLocation, "ExternalReferences")
                AddExternalAssembliesFromTheFolder(params, appAssemblyLocation)
            End If
        Catch ex As Exception
            'log something and try the next assembly...
            Logger.Warning("Error adding reference assemblies to compiler", ex)
        End Try

        ' The snippet is built as a class library held in memory, so no file is written.
        params.CompilerOptions = "/t:library"
        params.GenerateInMemory = True


        Return params
    End Function

    Public Shared Sub AddExternalAssembliesFromTheFolder(cParmas As CompilerParameters, folder As String)
        If Not String.IsNullOrWhiteSpace(folder) AndAlso System.IO.Directory.Exists(folder) Then
            ' The search includes subfolders, so nested DLLs are referenced too.
            For Each assFile In System.IO.Directory.GetFiles(folder, "*.dll", System.IO.SearchOption.AllDirectories)
                Try
                    AddRefferenceAssemly(cParmas, assFile)
                Catch ex As Exception
                    Logger.Warning($"Error adding the assembly '{assFile}' to compile references", ex)
                    If System.Diagnostics.Debugger.IsAttached Then
                        ' The failure is rethrown only under a debugger; otherwise it is logged
                        ' and the scan continues.
                        Throw
                    End If
                End Try
            Next
        End If
    End Sub

    Public Shared Sub AddRefferenceAssemly(cParmas As CompilerParameters, assemblyPath As String)
        If Not String.IsNullOrWhiteSpace(assemblyPath) Then
            ' Duplicates are matched on file name alone, ignoring case and path, so two different
            ' files named x.dll yield one reference.
            Dim dllName = IO.Path.GetFileName(assemblyPath).Trim().ToLower()
            If dllName.EndsWith(".dll") Then
                For i = 0 To cParmas.ReferencedAssemblies.Count - 1
                    If (IO.Path.GetFileName(cParmas.ReferencedAssemblies(i)).Trim.ToLower() = dllName) Then
                        Return
                    End If
                Next
                Try
                    If System.IO.Path.IsPathRooted(assemblyPath) Then
                        ' Rooted paths are loaded into the current domain first; if loading fails,
                        ' the catch skips the reference. Bare names like System.dll are added
                        ' without loading.
                        Assembly.LoadFile(assemblyPath)
                    End If
                    cParmas.ReferencedAssemblies.Add(assemblyPath)
                Catch ex As Exception
                    'Do nothing... cause it should have already been added as an resolved one...
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Initialises a new instance of the <see cref="VBEvalProvider" /> class.
    ''' </summary>
    Public Sub New()
        m_oCompilerErrors = New CompilerErrorCollection()
        Me.CompilerParameters = GetDefaultCompilerParameters()
    End Sub

    ''' <summary>
    ''' Initialises a new instance of the <see cref="VBEvalProvider" /> class.
    ''' </summary>
    Public Sub New(ProvideFullCode As Boolean)
        Me.New()
        m_ProvideFullCode = ProvideFullCode
    End Sub


    ''' <summary>
    ''' Evaluate a line of code.
    ''' </summary>
    ''' 'parameters'; the only parameter supported is an array of strings holding the parameters that were passed in from the command line or if this was called from a datasource the datasource; 
    ''' <returns>Object</returns>
    Public Function Eval(vbCode As String, ParamArray parameters As Object()) As Object


#Region " Implementation "
        Dim asmb As [Assembly]
        Dim obj As Object
        Dim methodInfo As MethodInfo
        Dim ReturnValue As Object

        vbCode = TextUtils.TextHelpers.ProcessImportText(vbCode, "'")

        m_oCompilerErrors.Clear()
        Dim providerOptions As New Dictionary(Of String, String)()
        providerOptions.Add("CompilerVersion", "v4.0")
        Dim oVBProvider As New VBCodeProvider(providerOptions)
        Dim cr As CompilerResults
        Dim builder As StringBuilder = New StringBuilder("")
        Dim numberOflinesAdded As Integer = 0
        If Not m_ProvideFullCode Then
            For Each importItem In [Imports]
                builder.Append("Imports " & importItem & vbCrLf)
            Next

            builder.Append("Namespace AlreLor.ScriptingServices" & vbCrLf)

            builder.Append("Class EvalRunTime " & vbCrLf)
            builder.Append("Public Function EvaluateIt(parameters as String) As Object " & vbCrLf)
            ' This counts the header lines before the snippet. With the eight default imports, the
            ' header is 8 + 3 = 11 lines, so Split gives 12 parts and 11 is stored.
            numberOflinesAdded = builder.ToString.Split(vbCrLf).Length - 1
            builder.Append(vbCode & vbCrLf)
            builder.Append("End Function " & vbCrLf)
            builder.Append("End Class " & vbCrLf)
            builder.Append("End Namespace" & vbCrLf)

            Logger.Debug("Running the following .Net script:" & vbCrLf & builder.ToString, Nothing)
        Else
            builder.Append(vbCode)
        End If

        ' Without wrapping, numberOflinesAdded stays 0, so reported lines are left unchanged.
        cr = oVBProvider.CompileAssemblyFromSource(CompilerParameters, builder.ToString())
        oVBProvider.Dispose()
        ' A nonzero count converts to True.
        If (cr.Errors.Count) Then
            CompilerErrors = cr.Errors

            'now fix the line counts to avoid confusion
            For Each cErrors As CompilerError In CompilerErrors
                cErrors.Line = cErrors.Line - numberOflinesAdded
            Next
        Else
            asmb = cr.CompiledAssembly
            ' The name must match the generated namespace and class, or those written by the
            ' caller in full-code mode.
            obj = asmb.CreateInstance("AlreLor.ScriptingServices.EvalRunTime")
            methodInfo = obj.[GetType]().GetMethod("EvaluateIt")
            ' The generated EvaluateIt takes one String, so parameters must hold exactly one value
            ' that binds to it; any other count makes Invoke throw.
            ReturnValue = methodInfo.Invoke(obj, parameters)
            Return ReturnValue
        End If
        ' This is reached only after compile errors, when ReturnValue was never assigned and the
        ' result is Nothing; callers must check CompilerErrors.
        Return ReturnValue
#End Region

    End Function


#End Region


End Class
End Namespace
