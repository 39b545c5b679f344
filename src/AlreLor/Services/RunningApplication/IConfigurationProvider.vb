' Contract for named application settings: test whether one exists, read it as Object with or
' without a string default, and write it with an optional encrypted flag.
Namespace Services.RunningApplication
Public Interface IConfigurationProvider
    Property Environment As String
    Function Exists(ByVal AppSetting As String) As Boolean
    Function GetConfig(ByVal AppSetting As String) As Object


    Function GetConfig(ByVal AppSetting As String, ByVal DefaultValue As String) As Object


    Sub SetConfig(ByVal AppSetting As String, ByVal Value As String)

    Sub SetConfig(ByVal AppSetting As String, ByVal Value As String, ByVal Encrypted As Boolean)


End Interface
End Namespace
