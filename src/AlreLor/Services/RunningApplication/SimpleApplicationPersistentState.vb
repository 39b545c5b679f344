' Keeps a per-user key/value store for one application in an encrypted file under local
' application data. The dictionary is loaded lazily from the file by whichever of SetValue, the
' GetValue overloads or RemoveValue runs first. Loading means: read the text, QuickDecrypt it,
' then deserialize it into a ConcurrentDictionary. Each loader handles an unreadable file
' differently. SetValue changes one entry and then rewrites the whole file through
' SaveApplicationState, which serializes then encrypts. RemoveValue changes only memory.
Imports AlreLor.Utilities
Imports AlreLor.Cryptography
Imports System.IO
Imports System.Reflection
Imports System.Collections.Concurrent

Namespace Services.RunningApplication
	Public Class SimpleApplicationPersistentState
		Implements IApplicationState

		''' <summary>
		''' The application name becomes the file-name prefix, so each application gets its own
		''' state file.
		''' </summary>
		Private m_ApplicatioName As String = Nothing

		Public Sub New(ApplicationName As String)
			m_ApplicatioName = ApplicationName
			' The path is fixed at construction and is not recomputed later.
			AppStatePath = GetStateFilePath()
		End Sub

		Private Property AppStatePath As String
		''' <summary>
		''' This stays Nothing until the first read or write loads or creates it.
		''' </summary>
		Private Property StateObjects As ConcurrentDictionary(Of String, Object)

		Private Function GetStateFilePath() As String
			' The entry assembly can be Nothing, for example when managed code is called from
			' unmanaged code. The executing assembly and then the calling assembly serve as
			' fallbacks.
			Dim ReflectionAssembly As Assembly = Assembly.GetEntryAssembly
			If (ReflectionAssembly Is Nothing) Then
				ReflectionAssembly = Assembly.GetExecutingAssembly
			End If
			If (ReflectionAssembly Is Nothing) Then
				ReflectionAssembly = Assembly.GetCallingAssembly
			End If
			' For example, application "Viewer" with assembly name "AlreLor.Desk" gives
			' <LocalApplicationData>\AlreLor\Viewer.AlreLor.Desk.persistentstate.
			Dim UserDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & Path.DirectorySeparatorChar & "AlreLor"
			Dim filename As String = m_ApplicatioName
			filename &= "." & ReflectionAssembly.GetName.Name

			Return Path.Combine(UserDirectory, filename & ".persistentstate")
		End Function

		Public Sub SaveApplicationState() Implements IApplicationState.SaveApplicationState

			Try
				' With nothing loaded there is nothing to write, so an existing file is not
				' replaced by an empty store.
				If (StateObjects Is Nothing) Then Return
				Dim sserial As String = SerializationHelpers.DumpObject(StateObjects)
				sserial = Cryptography.Symmetric.QuickEncrypt(sserial)
				' The folder is created first, because the first save may run before the directory
				' exists.
				Helpers.CreateFolderRecursive(Path.GetDirectoryName(AppStatePath))
				File.WriteAllText(AppStatePath, sserial)
			Catch ex As Exception
#If DEBUG Then
				' Save errors are silently dropped except in a debug build with a debugger
				' attached.
				If (System.Diagnostics.Debugger.IsAttached) Then
					Throw
				End If
#End If
			End Try
		End Sub

		Public Sub SetValue(key As String, value As Object) Implements IApplicationState.SetValue
			Try
				' If the file cannot be read or decrypted, the store starts empty. The save below
				' then overwrites the file, dropping its earlier entries.
				If (StateObjects Is Nothing) Then
					Dim statePath As String = AppStatePath
					If (File.Exists(statePath)) Then
						Try
							Dim fileContent As String = File.ReadAllText(statePath)
							fileContent = Cryptography.Symmetric.QuickDecrypt(fileContent)
							StateObjects = CType(SerializationHelpers.CreateObject(GetType(ConcurrentDictionary(Of String, Object)), fileContent), ConcurrentDictionary(Of String, Object))
						Catch ex As Exception
#If DEBUG Then
							If (System.Diagnostics.Debugger.IsAttached) Then
								Throw
							End If
#End If
						End Try
					End If
				End If
				If (StateObjects Is Nothing) Then
					StateObjects = New ConcurrentDictionary(Of String, Object)
				End If
				' The indexer adds a new key or replaces an existing value.
				StateObjects(key) = value
				' Every SetValue rewrites the whole file, not just the changed key.
				SaveApplicationState()
			Catch ex As Exception
				LogHelper.Log.Debug("Unexpected error while saving persistent object.", ex)
			End Try
		End Sub


		''' <summary>
		''' A missing or Nothing value is replaced by New T, stored and saved, so reading creates
		''' the key. If the cast fails, or the file cannot be read or decrypted, New T is returned
		''' without being stored, and the file is kept.
		''' </summary>
		Public Function GetValue(Of T As New)(key As String) As T Implements IApplicationState.GetValue
			If (StateObjects Is Nothing) Then
				Dim statePath As String = AppStatePath
				If (Not File.Exists(statePath)) Then
					StateObjects = New ConcurrentDictionary(Of String, Object)
				Else
					Try
						Dim fileContent As String = File.ReadAllText(statePath)
						fileContent = Cryptography.Symmetric.QuickDecrypt(fileContent)
						StateObjects = CType(SerializationHelpers.CreateObject(GetType(ConcurrentDictionary(Of String, Object)), fileContent), ConcurrentDictionary(Of String, Object))
					Catch ex As Exception
						' StateObjects stays Nothing here, so the next call tries to read the file
						' again.
						Return New T
					End Try
				End If
			End If
			Try
				Dim v As Object = Nothing
				Dim found As Boolean = StateObjects.TryGetValue(key, v)
				' The cast runs before the found check. A cast failure lands in the Catch below
				' and returns a New T that is not stored.
				Dim val As T = CType(v, T)
				If (Not found) Then
					val = New T
					SetValue(key, val)
				ElseIf (val Is Nothing) Then
					val = New T
					SetValue(key, val)
				End If
				Return val
			Catch ex As Exception
			End Try
			Return New T
		End Function

		''' <summary>
		''' This overload never stores the default. A missing file returns the default without
		''' creating the in-memory store, so later calls check the file again.
		''' </summary>
		Public Function GetValue(Of T)(key As String, defaultValue As T) As T Implements IApplicationState.GetValue
			If (StateObjects Is Nothing) Then
				Dim statePath As String = AppStatePath
				If (Not File.Exists(statePath)) Then
					Return defaultValue
				Else
					Try
						Dim fileContent As String = File.ReadAllText(statePath)
						fileContent = Cryptography.Symmetric.QuickDecrypt(fileContent)
						StateObjects = CType(SerializationHelpers.CreateObject(GetType(ConcurrentDictionary(Of String, Object)), fileContent), ConcurrentDictionary(Of String, Object))
					Catch ex As Exception
						Return defaultValue
					End Try
				End If
			End If
			Try
				Dim val As Object = Nothing
				If (StateObjects.TryGetValue(key, val)) Then
					' A stored value that cannot be converted to T makes the Catch return the
					' default.
					Return CType(val, T)
				Else
					Return defaultValue
				End If
			Catch ex As Exception
			End Try
			Return defaultValue
		End Function

		''' <summary>
		''' A key stored with the value Nothing returns Nothing, not the default, because
		''' TryGetValue reports it as found.
		''' </summary>
		Public Function GetValue(key As String, defaultValue As Object) As Object Implements IApplicationState.GetValue
			Dim val As Object = Nothing
			If (Not TryGetValue(key, val)) Then
				Return defaultValue
			End If
			Return val
		End Function

		Public Function GetValue(key As String) As Object Implements IApplicationState.GetValue
			Dim val As Object = Nothing
			If (Not TryGetValue(key, val)) Then
				Return Nothing
			End If
			Return val
		End Function


		''' <summary>
		''' Unlike GetValue(Of T), an unreadable file here leaves an empty store in memory. The file
		''' is not read again, and the next SetValue overwrites it.
		''' </summary>
		Private Function TryGetValue(key As String, ByRef val As Object) As Boolean
			If (StateObjects Is Nothing) Then
				Dim statePath As String = AppStatePath
				If (Not File.Exists(statePath)) Then
					StateObjects = New ConcurrentDictionary(Of String, Object)
				Else
					Try
						Dim fileContent As String = File.ReadAllText(statePath)
						fileContent = Cryptography.Symmetric.QuickDecrypt(fileContent)
						StateObjects = CType(SerializationHelpers.CreateObject(GetType(ConcurrentDictionary(Of String, Object)), fileContent), ConcurrentDictionary(Of String, Object))
					Catch ex As Exception
#If DEBUG Then
						If (System.Diagnostics.Debugger.IsAttached) Then
							Throw
						End If
#End If
						StateObjects = New ConcurrentDictionary(Of String, Object)
					End Try
				End If
			End If
			Try
				Dim v As Object = Nothing
				If (StateObjects.TryGetValue(key, v)) Then
					val = v
					Return True
				End If
			Catch ex As Exception
#If DEBUG Then
				If (System.Diagnostics.Debugger.IsAttached) Then
					Throw
				End If
#End If
			End Try
			Return False
		End Function


		''' <summary>
		''' Removing a missing key does nothing. The removal reaches the file only when a later
		''' SetValue or SaveApplicationState writes the store.
		''' </summary>
		Public Sub RemoveValue(key As String) Implements IApplicationState.RemoveValue
			If (StateObjects Is Nothing) Then
				Dim statePath As String = AppStatePath
				If (Not File.Exists(statePath)) Then
					StateObjects = New ConcurrentDictionary(Of String, Object)
				Else
					Try
						Dim fileContent As String = File.ReadAllText(statePath)
						fileContent = Cryptography.Symmetric.QuickDecrypt(fileContent)
						StateObjects = CType(SerializationHelpers.CreateObject(GetType(ConcurrentDictionary(Of String, Object)), fileContent), ConcurrentDictionary(Of String, Object))
					Catch ex As Exception
#If DEBUG Then
						If (System.Diagnostics.Debugger.IsAttached) Then
							Throw
						End If
#End If
						StateObjects = New ConcurrentDictionary(Of String, Object)
					End Try
				End If
			End If
			Try
				Dim v As Object = Nothing
				StateObjects.TryRemove(key, v)
			Catch ex As Exception
#If DEBUG Then
				If (System.Diagnostics.Debugger.IsAttached) Then
					Throw
				End If
#End If
			End Try
		End Sub

	End Class
End Namespace
