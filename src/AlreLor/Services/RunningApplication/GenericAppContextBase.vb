' Gives the running program its name, three-part version, code name and user documents folder.
' Whatever the constructor isn't given comes from the entry assembly, or from the executing
' assembly when there is no entry assembly. The four-argument constructor chains to the name-only
' one, so the assembly version is read first and then overwritten by the given numbers.
' ApplicationCodeName and the default UserDocsFolder read m_Name directly, so overriding
' ApplicationName changes only ApplicationNameAndVersion.
Imports System.Reflection

Namespace Services.RunningApplication
''' <summary>
''' Application context from a name and version; missing parts come from the entry assembly.
''' UserDocsFolder defaults to "My Documents\&lt;name&gt;".
''' </summary>
Public Class GenericAppContextBase
    Implements IAppContext

    Private ReadOnly m_Name As String
    Private ReadOnly m_Major, m_Minor, m_Patch As Integer
    ''' <summary>
    ''' Nothing means the default is still to be computed; assigning Nothing makes the next read
    ''' compute it again.
    ''' </summary>
    Private m_UserDocsFolder As String

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(ApplicationName As String)
        ' GetEntryAssembly returns Nothing when there is no managed entry point, as under some
        ' hosts, hence the fallback.
        Dim asm = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
        Dim v = asm.GetName().Version
        ' A null, empty or whitespace name is replaced by the assembly's simple name, so a blank
        ' name is never kept.
        m_Name = If(String.IsNullOrWhiteSpace(ApplicationName), asm.GetName().Name, ApplicationName)
        m_Major = v.Major
        m_Minor = v.Minor
        m_Patch = v.Build
    End Sub

    Public Sub New(ApplicationName As String, VersionMajor As Integer, VersionMinor As Integer, VersionPatch As Integer)
        Me.New(ApplicationName)
        m_Major = VersionMajor
        m_Minor = VersionMinor
        m_Patch = VersionPatch
    End Sub

    Public ReadOnly Property ApplicationVersionMajor As Integer Implements IAppContext.ApplicationVersionMajor
        Get
            Return m_Major
        End Get
    End Property

    Public ReadOnly Property ApplicationVersionMinor As Integer Implements IAppContext.ApplicationVersionMinor
        Get
            Return m_Minor
        End Get
    End Property

    Public ReadOnly Property ApplicationVersionPatch As Integer Implements IAppContext.ApplicationVersionPatch
        Get
            Return m_Patch
        End Get
    End Property

    Public ReadOnly Property ApplicationNameAndVersion As String Implements IAppContext.ApplicationNameAndVersion
        Get
            Return ApplicationName & " " & ApplicationVersion
        End Get
    End Property

    Public Property DebugMode As Boolean Implements IAppContext.DebugMode

    Public ReadOnly Property ApplicationVersion As String Implements IAppContext.ApplicationVersion
        Get
            Return $"{m_Major}.{m_Minor}.{m_Patch}"
        End Get
    End Property

    Public ReadOnly Property ApplicationVersionShort As String Implements IAppContext.ApplicationVersionShort
        Get
            Return $"{m_Major}.{m_Minor}"
        End Get
    End Property

    Public Overridable ReadOnly Property ApplicationName As String Implements IAppContext.ApplicationName
        Get
            Return m_Name
        End Get
    End Property

    Public Overridable ReadOnly Property ApplicationCodeName As String Implements IAppContext.ApplicationCodeName
        Get
            ' Only spaces are removed before upper-casing: "Log Viewer 2" becomes "LOGVIEWER2",
            ' while tabs and punctuation stay.
            Return m_Name.Replace(" ", "").ToUpperInvariant()
        End Get
    End Property

    Public Property UserDocsFolder As String Implements IAppContext.UserDocsFolder
        Get
            If m_UserDocsFolder Is Nothing Then
                ' Computed on first read as the Documents folder plus m_Name, then cached; nothing
                ' here creates the folder.
                m_UserDocsFolder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), m_Name)
            End If
            Return m_UserDocsFolder
        End Get
        Set(value As String)
            m_UserDocsFolder = value
        End Set
    End Property

    Public Property CommandLine As Global.AlreLor.RunningApplication.CommandLineArguments Implements IAppContext.CommandLine

    ''' <summary>
    ''' Each instance starts with its own AppContextExBase.
    ''' </summary>
    Public Property Extensions As IAppContextEx = New AppContextExBase() Implements IAppContext.Extensions
End Class
End Namespace
