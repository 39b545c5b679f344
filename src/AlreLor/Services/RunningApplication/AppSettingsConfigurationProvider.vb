' Reads settings from the application's appSettings section, and never writes them. A key's plain
' value is used first. If there is none, a value stored under the key plus "_enc" is decrypted
' with QuickDecrypt. If neither is set, the caller's default is returned. Both SetConfig overloads
' throw NotSupportedException.
Imports System.Configuration
Namespace Services.RunningApplication
	Public Class AppSettingsConfigurationProvider
		Implements IConfigurationProvider

		Public Property Environment As String = "" Implements IConfigurationProvider.Environment

		Public Function Exists(AppSetting As String) As Boolean Implements IConfigurationProvider.Exists
			' A key that is present but set to an empty string counts as missing, the same as an
			' absent key.
			Return Not String.IsNullOrEmpty(ConfigurationManager.AppSettings(AppSetting))
		End Function

		Public Function GetConfig(AppSetting As String) As Object Implements IConfigurationProvider.GetConfig
			Return GetConfig(AppSetting, Nothing)
		End Function

		Public Function GetConfig(AppSetting As String, DefaultValue As String) As Object Implements IConfigurationProvider.GetConfig
			' The plain key wins when both it and its "_enc" twin are set. For example, "Db" is
			' returned as stored, and "Db_enc" is never read.
			If (Exists(AppSetting)) Then
				Return ConfigurationManager.AppSettings(AppSetting)
			ElseIf (Exists(AppSetting & "_enc")) Then
				Return Cryptography.Symmetric.QuickDecrypt(ConfigurationManager.AppSettings(AppSetting & "_enc"))
			End If
			Return DefaultValue
		End Function


		Public Sub SetConfig(AppSetting As String, Value As String) Implements IConfigurationProvider.SetConfig
			Throw New NotSupportedException()
		End Sub
		Public Sub SetConfig(AppSetting As String, Value As String, Encrypted As Boolean) Implements IConfigurationProvider.SetConfig
			Throw New NotSupportedException()
		End Sub

	End Class
End Namespace
