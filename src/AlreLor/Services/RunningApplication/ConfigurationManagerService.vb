' Resolves a setting by trying the environment-prefixed key and then the plain key, each also with
' an _enc suffix, looking first in the per-user dictionary and then in appSettings. That
' dictionary is loaded once from the XML file, and every SetConfig rewrites the whole file from
' it.
Imports System.Configuration
Imports System.IO
Imports System.Xml.Linq

Namespace Services.RunningApplication
''' <summary>
''' Settings of one application: values set by the program are kept per user in
''' &lt;LocalApplicationData&gt;/AlreLor/&lt;name&gt;.settings.config; the appSettings of the
''' program's .config file give the defaults. With an Environment (e.g. "dev") a key
''' "&lt;Environment&gt;:&lt;key&gt;" wins over the plain key. "&lt;key&gt;_enc" holds an
''' encrypted value.
''' </summary>
Public Class ConfigurationManagerService
    Implements IConfigurationProvider

    Private ReadOnly m_SettingsPath As String
    Private m_Settings As Dictionary(Of String, String)
    Private ReadOnly m_Lock As New Object

    Public Sub New(ApplicationName As String)
        Dim folder = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "AlreLor")
        m_SettingsPath = Path.Combine(folder, ApplicationName & ".settings.config")
    End Sub

    Public Property Environment As String = "" Implements IConfigurationProvider.Environment

    Public ReadOnly Property SettingsFilePath As String
        Get
            Return m_SettingsPath
        End Get
    End Property

    Private Function Settings() As Dictionary(Of String, String)
        SyncLock m_Lock
            If m_Settings Is Nothing Then
                m_Settings = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Try
                    If File.Exists(m_SettingsPath) Then
                        ' Any root element is accepted; only its add children are read, and a
                        ' later duplicate key overwrites an earlier one.
                        For Each e In XDocument.Load(m_SettingsPath).Root.Elements("add")
                            m_Settings(CStr(e.Attribute("key"))) = CStr(e.Attribute("value"))
                        Next
                    End If
                Catch ex As Exception
                    ' A file that can't be read leaves whatever was loaded before the error, and
                    ' no later call tries to read it again.
                    CommonServiceProviders.Logger.Warning("Can't read the settings file " & m_SettingsPath, ex)
                End Try
            End If
            Return m_Settings
        End SyncLock
    End Function

    Private Function Lookup(key As String, ByRef value As String) As Boolean
        Dim s = Settings()
        SyncLock m_Lock
            If s.TryGetValue(key, value) Then Return True
        End SyncLock
        ' appSettings is the fallback for any key the user hasn't set.
        value = ConfigurationManager.AppSettings(key)
        Return value IsNot Nothing
    End Function

    Private Function Find(AppSetting As String, ByRef value As String) As Boolean
        Dim keys As New List(Of String)
        If Not String.IsNullOrEmpty(Environment) Then keys.Add(Environment & ":" & AppSetting)
        keys.Add(AppSetting)
        For Each k In keys
            ' With Environment dev and key Theme, the tries are dev:Theme, dev:Theme_enc, Theme,
            ' then Theme_enc. A prefixed key in appSettings therefore wins over a plain key the
            ' user saved.
            If Lookup(k, value) Then Return True
            If Lookup(k & "_enc", value) Then
                ' The value is decrypted before it is returned, so callers never see the stored
                ' _enc form.
                value = Cryptography.Symmetric.QuickDecrypt(value)
                Return True
            End If
        Next
        Return False
    End Function

    Public Function Exists(AppSetting As String) As Boolean Implements IConfigurationProvider.Exists
        Dim v As String = Nothing
        Return Find(AppSetting, v)
    End Function

    Public Function GetConfig(AppSetting As String) As Object Implements IConfigurationProvider.GetConfig
        Return GetConfig(AppSetting, Nothing)
    End Function

    Public Function GetConfig(AppSetting As String, DefaultValue As String) As Object Implements IConfigurationProvider.GetConfig
        Dim v As String = Nothing
        ' DefaultValue is returned only when none of the tried names is found; it is Nothing for
        ' the one-argument form.
        If Find(AppSetting, v) Then Return v
        Return DefaultValue
    End Function

    Public Sub SetConfig(AppSetting As String, Value As String) Implements IConfigurationProvider.SetConfig
        SetConfig(AppSetting, Value, False)
    End Sub

    Public Sub SetConfig(AppSetting As String, Value As String, Encrypted As Boolean) Implements IConfigurationProvider.SetConfig
        Dim s = Settings()
        SyncLock m_Lock
            ' When Environment is set, writes go to the prefixed key, so the plain key stays as it
            ' was.
            Dim key = If(String.IsNullOrEmpty(Environment), AppSetting, Environment & ":" & AppSetting)
            s.Remove(key)
            ' Both forms are removed so that only the plain or the _enc entry remains for the key.
            ' A null Value is stored as an empty value.
            s.Remove(key & "_enc")
            If Encrypted Then
                s(key & "_enc") = Cryptography.Symmetric.QuickEncrypt(If(Value, ""))
            Else
                s(key) = If(Value, "")
            End If
            Helpers.CreateFolderRecursive(Path.GetDirectoryName(m_SettingsPath))
            Dim doc As New XDocument(New XElement("appSettings", s.Select(Function(kv) New XElement("add", New XAttribute("key", kv.Key), New XAttribute("value", kv.Value)))))
            ' The whole dictionary is written back under the lock, including entries that were
            ' read from the file at load.
            doc.Save(m_SettingsPath)
        End SyncLock
    End Sub
End Class

''' <summary>
''' Counts the installer's "installapp" runs in the application settings.
''' </summary>
Public Class InstallationCounters
    Private Sub New()
    End Sub

    Public Const InstallCounterKey As String = "InstallationCounters.InstallCount"
    Public Const LastInstallDateKey As String = "InstallationCounters.LastInstallDate"

    Public Shared ReadOnly Property InstallCount As Integer
        Get
            Dim n As Integer
            ' A missing, unparsable or unreachable setting counts as 0, since a failed TryParse
            ' leaves n at 0.
            Integer.TryParse(CStr(CommonServiceProviders.Configuration?.GetConfig(InstallCounterKey, "0")), n)
            Return n
        End Get
    End Property

    Public Shared Sub IncreaseInstallCounter()
        Dim cfg = CommonServiceProviders.Configuration
        If cfg Is Nothing Then Throw New InvalidOperationException("No configuration service is registered.")
        ' Both values go through SetConfig unencrypted; the time is stored in round-trip format.
        cfg.SetConfig(InstallCounterKey, (InstallCount + 1).ToString(Globalization.CultureInfo.InvariantCulture), False)
        cfg.SetConfig(LastInstallDateKey, DateTime.Now.ToString("o", Globalization.CultureInfo.InvariantCulture), False)
    End Sub
End Class
End Namespace
