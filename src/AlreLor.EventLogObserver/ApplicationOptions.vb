' Holds the user-editable settings shown in a property grid. The attributes set each setting's
' grid category, label, help text, default and editor. Most settings are auto-properties whose
' initial value matches their DefaultValue attribute. The two folder settings fall back to paths
' under the Personal (My Documents) special folder while unset. The EvtxECmd maps folder has no
' field of its own: it reads and writes the "EVtxECmd" default properties object held by
' ParsingReaderFactory, so its value lives in the factory rather than in this object.
Imports AlreLor.PortableLogParser.Common
Imports AlreLor.WinForms.PropertyGrid
Imports System.ComponentModel
Imports System.Drawing.Design
Imports AlreLor.LogParser.InputFormats

Public Class ApplicationOptions

    ''' <summary>
    ''' An empty string means "not chosen yet"; the getter replaces it with the default path on
    ''' first read.
    ''' </summary>
    Private m_DefaultUserFilesFolder As String = ""
    <Category("Default Folders")>
    <DisplayName("User Files Folder")>
    <Description("Folder where data files are located. By default this folder is located in My Documents or is LPL installation folder (depending on your installation)")>
    <Editor(GetType(PropertyHelper_SelectFolder), GetType(UITypeEditor))>
    Public Property DefaultUserFilesFolder As String
        Get
            ' On the first read with an empty field, the default is stored in the field, so later
            ' reads return that same path. For example, it gives "<Documents>\Event Log Observer\"
            ' with a trailing separator. Setting the value back to "" makes the next read rebuild
            ' the default.
            If m_DefaultUserFilesFolder = "" Then
                m_DefaultUserFilesFolder = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Event Log Observer" & IO.Path.DirectorySeparatorChar)
            End If
            Return m_DefaultUserFilesFolder
        End Get
        Set(value As String)
            m_DefaultUserFilesFolder = value
        End Set
    End Property

    Private m_AppDataFolder As String = ""
    <Category("Default Folders")>
    <DisplayName("Application Data Folder")>
    <Description("Folder where program writes log files, backups and other application data. By default this folder is located in My Documents")>
    <Editor(GetType(PropertyHelper_SelectFolder), GetType(UITypeEditor))>
    Public Property AppDataFolder As String
        Get
            ' Unlike DefaultUserFilesFolder, the default "<Documents>\Event Log Observer\AppData\"
            ' is returned but not stored, so the field stays empty until a value is set
            ' explicitly.
            If m_AppDataFolder = "" Then
                Return System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Event Log Observer", "AppData" & IO.Path.DirectorySeparatorChar)
            End If
            Return m_AppDataFolder
        End Get
        Set(value As String)
            m_AppDataFolder = value
        End Set
    End Property

    ''' <summary>
    ''' The DefaultValue attribute equals the initializer, so the property grid treats 500 as the
    ''' unchanged value and can reset to it.
    ''' </summary>
    <Category("Query defaults")>
    <DisplayName("Default rows limit")>
    <DefaultValue(500)>
    <Description("Default rows limit when query is run for the first time.")>
    Public Property DefaultLimit As Integer = 500

    <Category("Query defaults")>
    <DisplayName("Allow inline VB.NET scripts")>
    <DefaultValue(True)>
    <Description("Allows inline VB.NET code to be executed in the query. The inline VB.NET is between <% and %>")>
    Public Property UseVbNetScript As Boolean = True

    <Category("Windows Event log options")>
    <DisplayName("Load empty system logs in the EVT tree")>
    <DefaultValue(False)>
    <Description("If FALSE only logs that has rows will be loaded in the Windows Events tree")>
    Public Property LoadEmptyWindowsEvents As Boolean = False

    <Category("Windows Event log options")>
    <DisplayName("DefaultDashboardLimit")>
    <DefaultValue(1000)>
    <Description("Rows limit when loading the default dashboard from Windows Event Log tree.")>
    Public Property DefaultDashboardLimit As Integer = 1000

    ''' <summary>
    ''' The initial value is taken from ParsingReaderFactory for the "EVT" input type when this
    ''' object is constructed. The grid shows it through the command-line parameter converter and
    ''' edits it in a properties dialog.
    ''' </summary>
    <Category("Windows Event log options")>
    <DisplayName("Default -i:EVT settings")>
    <DefaultValue(CStr(Nothing))>
    <Description("Default settings for reading Windows Event logs (-i:EVT input type).")>
    <TypeConverter(GetType(PropertyHelper_CommandLineParamsStringType))>
    <Editor(GetType(PropertyHelper_PropertiesDialogBox), GetType(UITypeEditor))>
    Public Property DefaultEvtProperties() As WindowsEventLogEx = ParsingReaderFactory.GetInputFormatPropertiesObject("EVT", True)

    <Category("Windows Event log options")>
    <DisplayName("Highlight Warnings and Errors")>
    <DefaultValue(True)>
    <Description("Highlight Errors, Warnings and Critical events for Windows EVT and EvtxECmd format.")>
    Public Property HighlightWarningsAndErrors As Boolean = True

    <Category("EvtxECmd input options")>
    <DisplayName("EvtxECmd Maps Folder")>
    <Description("Folder where program will look for map files for EVtxECmd input type")>
    <Editor(GetType(PropertyHelper_SelectFolder), GetType(UITypeEditor))>
    Public Property EvtxECmdMapsFolder As String
        Get
            ' Each read fetches the factory's current EVtxECmd properties object, so the folder
            ' shown always reflects the factory's default.
            Dim inpFFormat As EvtxECmdEventLogParser = ParsingReaderFactory.GetInputFormatPropertiesObject("EVtxECmd", True)
            Return inpFFormat.MapsDirectory
        End Get
        Set(value As String)
            ' The change is written into the factory's EVtxECmd properties object and handed back
            ' through SetInputFormatDefaultProperties. That makes the new folder the default used
            ' for that input type.
            Dim inpFFormat As EvtxECmdEventLogParser = ParsingReaderFactory.GetInputFormatPropertiesObject("EVtxECmd", True)
            inpFFormat.MapsDirectory = value
            ParsingReaderFactory.SetInputFormatDefaultProperties("EVtxECmd", inpFFormat)
        End Set
    End Property

    <Category("EvtxECmd input options")>
    <DisplayName("Download EvtxECmd Maps on start")>
    <DefaultValue(False)>
    <Description("Download EvtxECmd maps from GitHub repository on program start.")>
    Public Property DownloadEvtxECmdMapsOnStart As Boolean = False

    ''' <summary>
    ''' A value of 0 leaves the text size unchanged. Positive values enlarge the text and negative
    ''' values shrink it, by that many percent.
    ''' </summary>
    <Category("User Interface (UI)")>
    <DisplayName("Text size in percents")>
    <DefaultValue(0)>
    <Description("Increase or decrease the default text size (in percents).")>
    Public Property ChangeTextSizeInPercents As Integer = 0

    <Category("User Interface (UI)")>
    <DisplayName("Enable code completion in the editor")>
    <DefaultValue(True)>
    <Description("Enable code completion in the editor for the languages that supports code completion (ex SQL, VB.NET, C#...)")>
    Public Property EnableCodeCompletionInTextEditor As Boolean = True

End Class
