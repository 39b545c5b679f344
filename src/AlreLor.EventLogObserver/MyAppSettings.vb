Imports AlreLor.ApplicationBuildingBlocksVB
Public NotInheritable Class MyAppSettings

#Region "Shared Constants"
    <Flags()>
    Enum PreferencesEnum As Long
        <AlreLor.Utilities.EnumDescriptionAttribute("Open Output Window on Start")> OpenOutputWindowOnStart = 2 ^ 1
        <AlreLor.Utilities.EnumDescriptionAttribute("Scale Icons in menus to match the DPI settings")> ScaleIcons = 2 ^ 2
        <AlreLor.Utilities.EnumDescriptionAttribute("Do not use holiday skins")> NoHolidaySkins = 2 ^ 3
        <AlreLor.Utilities.EnumDescriptionAttribute("Do not show splesh screen (fast start)")> FastStart = 2 ^ 4
        <AlreLor.Utilities.EnumDescriptionAttribute("Tablet toolbar (requires app restart)")> TabletMode = 2 ^ 5
        <AlreLor.Utilities.EnumDescriptionAttribute("Debug mode is active (detailed error messages)")> DebugMode = 2 ^ 6
    End Enum

#End Region 'Shared Properties

#Region " Shared Constructors "
#End Region
End Class

Partial Public NotInheritable Class MyAppSettings
#Region "Shared Access"

    ''' <summary>
    ''' A value of -1 marks the cache as not yet loaded, so the first read of Preferences loads from
    ''' configuration. Any negative value makes the getter reload on every read.
    ''' </summary>
    Private Shared _Preferences As Int64 = -1
    Public Shared Property Preferences As Int64
        Get
            If _Preferences < 0 Then
                Try
                    ' The key comes from the accessor's own name: in the getter that is
                    ' "get_Preferences", and Substring(3) drops "get" to give "_Preferences". The
                    ' setter's "set_Preferences" yields the same key, so both accessors share one
                    ' stored entry. When nothing is stored, the default text "0" parses to no
                    ' flags set.
                    _Preferences = Long.Parse(Configuration.GetConfig(Reflection.MethodBase.GetCurrentMethod.Name.Substring(3), CLng(0).ToString))
                Catch
                    ' With a debugger attached, a parse or provider failure is rethrown. Otherwise
                    ' the cache becomes 0, so every flag reads as off and the failing load is not
                    ' retried.
                    If Debugger.IsAttached Then Throw
                    _Preferences = 0
                End Try
            End If
            Return _Preferences
        End Get
        Set(value As Int64)
            ' The cache is updated before the value is persisted, so later reads return the new
            ' value without going back to configuration.
            _Preferences = value
            Configuration.SetConfig(Reflection.MethodBase.GetCurrentMethod.Name.Substring(3), CStr(value), False)
        End Set
    End Property

    ''' <summary>
    ''' A flag made by combining several enum members is True only when all of its bits are set. For
    ''' example, with Preferences = 6, OpenOutputWindowOnStart Or ScaleIcons (6) gives True, while
    ''' ScaleIcons Or NoHolidaySkins (12) gives 6 And 12 = 4, which is not 12, so False.
    ''' </summary>
    Public Shared Function CheckPreferencesFlags(ByVal flag As PreferencesEnum) As Boolean
        ' Check specific flag Returns True if flag is turned on
        ' otherwise returns False
        If ((Preferences And flag) = flag) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Each call reads the whole bit set and writes it back through the Preferences setter, so
    ''' every change is persisted at once. For example, turning off ScaleIcons from 6 computes 6 And
    ''' Not 4 = 2.
    ''' </summary>
    Public Shared Sub SetPreferencesFlags(ByVal flag As PreferencesEnum, ByVal value As Boolean)
        ' Set specific flag to on/off
        If (value) Then
            ' turn on
            Preferences = Preferences Or CLng(flag)
        Else
            ' turn off
            Preferences = Preferences And Not CLng(flag)
        End If
    End Sub

    ''' <summary>
    ''' All settings in this class read and write through this single shared provider.
    ''' </summary>
    Private Shared ReadOnly Property Configuration As Services.RunningApplication.IConfigurationProvider
        Get
            Return CommonServiceProviders.Configuration
        End Get
    End Property

    ''' <summary>
    ''' The constructor is private, so the class cannot be instantiated and is used only through its
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Property ApplicationStyle As String
        Get
            Try
                ' Unlike Preferences, this value is not cached, so each read queries the
                ' configuration under the key "_ApplicationStyle".
                Return Configuration.GetConfig(Reflection.MethodBase.GetCurrentMethod.Name.Substring(3), "Office 2013 White".ToString)
            Catch
                If Debugger.IsAttached Then Throw
                Return "Office 2013 White"
            End Try
        End Get
        Set(value As String)
            Configuration.SetConfig(Reflection.MethodBase.GetCurrentMethod.Name.Substring(3), value, False)
        End Set
    End Property
    Public Shared Property ApplicationStylePalette As String
        Get
            ' The key becomes "_ApplicationStylePalette1" because of the appended "1", and the
            ' setter builds the same key.
            Dim key As String = Reflection.MethodBase.GetCurrentMethod.Name.Substring(3) & "1"
            Dim str As String = CommonServiceProviders.Configuration.GetConfig(key)
            ' A missing or empty stored value returns "".
            If str = "" Or str Is Nothing Then Return ""
            Try
                Return str
            Catch
                If Debugger.IsAttached Then Throw
                Return ""
            End Try
        End Get
        Set(value As String)
            CommonServiceProviders.Configuration.SetConfig(Reflection.MethodBase.GetCurrentMethod.Name.Substring(3) & "1", value, False)
        End Set
    End Property
    Public Shared ReadOnly Property IsSettingsDialogPasswordProtected As Boolean
        Get
            Dim s As String = Configuration.GetConfig("_PWDS")
            ' The dialog counts as protected only when a hash is stored and it is not this
            ' specific constant value.
            Return s <> "" AndAlso s <> "DA39A3EE5E6B4B0D3255BFEF95601890AFD80709"
        End Get
    End Property
    Public Shared ReadOnly Property IsActivated As Boolean
        Get
            Dim ret As Boolean = True
            Return ret
        End Get
    End Property

    Public Shared Property WriteOutputWindowToLogFile As Boolean
        Get
            Try
                ' The stored text must be "True" or "False" in any letter case. Any other text
                ' falls back to False when no debugger is attached.
                Return Boolean.Parse(Configuration.GetConfig(Reflection.MethodBase.GetCurrentMethod.Name.Substring(3), False.ToString))
            Catch
                If Debugger.IsAttached Then Throw
                Return False
            End Try
        End Get
        Set(value As Boolean)
            Configuration.SetConfig(Reflection.MethodBase.GetCurrentMethod.Name.Substring(3), CStr(value), False)
        End Set
    End Property

    Public Shared Property LastTimeFileBackupWasMade As Date
        Get
            Dim d As Date = Date.Today
            Try
                ' The setter writes the date with CStr and the getter parses it with Date.Parse,
                ' both using the current culture. A missing or unparsable value reads as today's
                ' date.
                Return Date.Parse(Configuration.GetConfig(Reflection.MethodBase.GetCurrentMethod.Name.Substring(3), d.ToString))
            Catch
                If Debugger.IsAttached Then Throw
                Return d
            End Try
        End Get
        Set(value As Date)
            Configuration.SetConfig(Reflection.MethodBase.GetCurrentMethod.Name.Substring(3), CStr(value), False)
        End Set
    End Property

    Public Shared Property AutoUpdateCheckedDayOfYear As Integer
        Get
            Dim dayOfYear As Integer = Date.Today.DayOfYear
            Try
                ' A missing value defaults to today's day of year, for example 32 on 1 February,
                ' so a day that was never recorded reads the same as today.
                Return Integer.Parse(Configuration.GetConfig(Reflection.MethodBase.GetCurrentMethod.Name.Substring(3), dayOfYear.ToString))
            Catch
                If Debugger.IsAttached Then Throw
                Return dayOfYear
            End Try
        End Get
        Set(value As Integer)
            Configuration.SetConfig(Reflection.MethodBase.GetCurrentMethod.Name.Substring(3), CStr(value), False)
        End Set
    End Property
#End Region

#Region "Shared Defaults"
    Private Shared m_Defaults As ApplicationOptions = Nothing
    Public Shared ReadOnly Property Options As ApplicationOptions
        Get
            ' The object is built once, on first access, and is then reused. If stored text
            ' exists, SetObject fills this existing instance. If that fails, the error goes to
            ' HandleDebugException and the instance keeps its constructor values.
            If m_Defaults Is Nothing Then
                m_Defaults = New ApplicationOptions
                Dim prefName As String = "ApplicationDefaults"
                Dim s As String = Configuration.GetConfig(prefName)
                If s <> "" And Not s Is Nothing Then
                    ' read in exisiting values from disk
                    Try
                        AlreLor.Utilities.SerializationHelpers.SetObject(m_Defaults, s)
                    Catch e As Exception
                        CommonServiceProviders.ExceptionHandler.HandleDebugException(e)
                    End Try
                End If
            End If
            Return m_Defaults
        End Get
    End Property

    Private Shared m_ApplicationState As ApplicationState = Nothing
    Public Shared ReadOnly Property ApplicationState As ApplicationState
        Get
            ' This follows the same lazy load-once pattern as Options, but uses the
            ' "ApplicationState" key.
            If m_ApplicationState Is Nothing Then
                m_ApplicationState = New ApplicationState
                Dim prefName As String = "ApplicationState"
                Dim s As String = Configuration.GetConfig(prefName)
                If s <> "" And Not s Is Nothing Then
                    ' read in exisiting values from disk
                    Try
                        AlreLor.Utilities.SerializationHelpers.SetObject(m_ApplicationState, s)
                    Catch e As Exception
                        CommonServiceProviders.ExceptionHandler.HandleDebugException(e)
                    End Try
                End If
            End If
            Return m_ApplicationState
        End Get
    End Property

    Public Shared Sub SaveApplicationDefaults()
        ' Nothing is written unless Options has been read at least once, because m_Defaults is
        ' only created there.
        If Not m_Defaults Is Nothing Then
            Dim s As String = AlreLor.Utilities.SerializationHelpers.DumpObject(m_Defaults)
            Configuration.SetConfig("ApplicationDefaults", s, True)
        End If
    End Sub

    Public Shared Sub SaveApplicationState()
        ' Nothing is written unless the ApplicationState property has been read at least once.
        If Not m_ApplicationState Is Nothing Then
            Dim s As String = AlreLor.Utilities.SerializationHelpers.DumpObject(m_ApplicationState)
            Configuration.SetConfig("ApplicationState", s, False)
        End If
    End Sub

    Public Shared Sub SetSettingsPassword(ByVal password As String)
        If password = "" Then
            Configuration.SetConfig("_PWDS", "", True)
        End If
        Dim data As New AlreLor.Cryptography.Data
        ' Only the SHA-1 hex digest of the password is stored under "_PWDS", never the password
        ' itself. CheckSettingsPassword depends on this exact hashing.
        Dim hash As New AlreLor.Cryptography.Hash(AlreLor.Cryptography.Hash.Provider.SHA1)
        data.Text = password
        Dim str As String = hash.Calculate(data).Hex
        Configuration.SetConfig("_PWDS", str, True)
    End Sub
    Public Shared Function CheckSettingsPassword(ByVal password As String) As Boolean

        Dim data As New AlreLor.Cryptography.Data
        Dim hash As New AlreLor.Cryptography.Hash(AlreLor.Cryptography.Hash.Provider.SHA1)
        data.Text = password
        ' The password is checked by hashing the input the same way as SetSettingsPassword and
        ' comparing the hex strings exactly, so the stored digest and the computed one must use
        ' the same letter case.
        Dim str As String = hash.Calculate(data).Hex
        Return (Configuration.GetConfig("_PWDS") = str)

    End Function

#End Region
#Region "Schema version"
#End Region

End Class
