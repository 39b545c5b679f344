' Logs application exceptions at error, warning or debug level, and shows the composed text in a
' message box through CommonServiceProviders.MessageBox. The box is skipped only for exceptions
' marked as already handled. Each two-argument handler holds one shared lock while it logs, builds
' the text with BuildErrorMessage, and then shows or logs it, so concurrent reports appear one at
' a time. BuildErrorMessage also drains the global exception stack into the message. A failure
' inside a handler is logged as fatal and rethrown only in debug mode. The one-argument overloads
' catch such rethrows and fall back to a plain MsgBox.
Imports System.Text
Imports AlreLor.Utilities

Namespace Services.RunningApplication
	Public Class ExceptionHandlersWithMsgBoxes
		Implements IExceptionHandlers

		Public Shared Property DisableWaringDialogBox As Boolean = False
		''' <summary>
		''' The lock object is shared by every instance, so handlers on different instances still
		''' take turns.
		''' </summary>
		Private Shared _syncObject As New Object

		Private ReadOnly Property DebugMode As Boolean
			Get
				Return CommonServiceProviders.AppContext.DebugMode
			End Get
		End Property

		''' <summary>
		''' A box is suppressed for a HandledException, or for any exception whose message contains
		''' the marker text. An example is a rethrown wrapper that carries "[APPLICATION HANDLED
		''' EXCEPTION]: " inside its message.
		''' </summary>
		Private Function ShouldShowMessageBox(ex As Exception) As Boolean
			If (TypeOf ex Is HandledException) Then
				Return False
			ElseIf (ex.Message.IndexOf("[APPLICATION HANDLED EXCEPTION]: ") >= 0) Then
				Return False
			Else
				Return True
			End If
		End Function


		Private ReadOnly Property GlobalExceptionStackService As IGlobalExceptionStack
			Get
				Return GlobalExcStackReportingException.GlobalExceptionStackService
			End Get
		End Property

		''' <summary>
		''' With err "Load failed" in release mode, the result starts "Load failed", then a new
		''' line, then "Error: " and the exception message. With an empty err, only the message
		''' appears. Debug mode uses the full exception text instead of the message.
		''' </summary>
		Private Function BuildErrorMessage(err As String, exc As Exception) As String
			Dim sb As New StringBuilder
			If (Not String.IsNullOrEmpty(err)) Then
				sb.AppendLine(err)
				sb.Append("Error: ")
			End If

			If (DebugMode()) Then
				sb.Append(exc.ToString)
			Else
				Dim msg As String = exc.Message
				' For SQLite exceptions, the message is cut at the first "--->". A plugin
				' exception type name that follows a newline is also removed, so the user sees
				' only the leading message.
				If (exc.GetType.FullName = "System.Data.SQLite.SQLiteException" AndAlso msg.IndexOf("--->") >= 0) Then
					'Hack for bad message from internal System.Data.SQLite
					msg = msg.Substring(0, msg.IndexOf("--->")).Replace(vbNewLine & "AlreLor.LogParser.InputFormats.LogparserCustomPluginException", "")
				End If
				sb = sb.Append(msg)
			End If

			' A blank line is added whenever the stack service exists, even if the stack is empty.
			If (GlobalExceptionStackService IsNot Nothing) Then
				sb.AppendLine()
				If (GlobalExceptionStackService.Exceptions.Count > 0) Then
					' By the framework rule, GetBaseException on an aggregate with a single
					' stacked exception returns that exception's innermost cause. With several
					' stacked exceptions it returns the aggregate itself.
					Dim aggExcetion As New AggregateException(GlobalExceptionStackService.Exceptions)
					If (DebugMode()) Then
						sb.AppendLine(aggExcetion.GetBaseException.ToString())
					Else
						sb.AppendLine(aggExcetion.GetBaseException.Message)
					End If
					GlobalExcStackReportingException.GlobalExceptionStackService?.Exceptions.Clear()
				End If
				' The stack is emptied after reading, so the same stacked exceptions are not
				' appended to the next report.
				GlobalExceptionStackService.Exceptions.Clear()
			End If
			Return sb.ToString
		End Function

		Public Overridable Sub HandleAppException(err As String, exc As System.Exception) Implements IExceptionHandlers.HandleAppException
			Try
				SyncLock (_syncObject)
					CommonServiceProviders.Logger.Error("Application Exception Handlers: " & err, exc)
					Dim errMessage As String = BuildErrorMessage(err, exc)
					If (ShouldShowMessageBox(exc)) Then
						' With a debugger attached, the full exception text is appended even when
						' DebugMode is off.
						If (System.Diagnostics.Debugger.IsAttached) Then
							errMessage &= vbNewLine & "IN DEV-DEBUG MODE ONLY: " & exc.ToString
						End If
						' MessageBox logging is turned off while the box is shown, because the
						' exception has already been logged above. The previous setting is
						' restored afterwards.
						Dim initalLogMsg = CommonServiceProviders.MessageBox.LogMessages
						CommonServiceProviders.MessageBox.LogMessages = False
						CommonServiceProviders.MessageBox.ShowError(errMessage, "")
						CommonServiceProviders.MessageBox.LogMessages = initalLogMsg
					Else
						'Don't show it but log it
						CommonServiceProviders.Logger.Error(errMessage, Nothing)
					End If
				End SyncLock
			Catch ex As Exception
				CommonServiceProviders.Logger.Fatal("Unknown Error in Application Exception Handlers: " & err & vbNewLine & exc.ToString, ex)
				' In release mode a failure inside the handler is swallowed after the fatal log
				' entry. In debug mode it is rethrown to the caller.
				If (DebugMode()) Then
					CommonServiceProviders.Logger.Fatal("FOR DEBUG: ERROR IN APPLICATIOON EXCEPTION HANDLER: " & ex.ToString & vbNewLine & err & vbNewLine & err.ToString, Nothing)
					Throw
				End If
			End Try
		End Sub

		Public Overridable Sub HandleAppException(exc As System.Exception) Implements IExceptionHandlers.HandleAppException
			Try
				HandleAppException("", exc)
			Catch ex As Exception
				' This is the last resort when the two-argument handler rethrows in debug mode. It
				' bypasses the logger and the message box service.
				MsgBox("FATAL: " & ex.ToString)
			End Try
		End Sub

		Public Sub HandleWarningException(warn As String, exc As System.Exception) Implements IExceptionHandlers.HandleWarningException
			Try
				SyncLock _syncObject
					CommonServiceProviders.Logger.Warning("Application Exception Handlers: " & warn, exc)
					Dim warnMessage As String = BuildErrorMessage(warn, exc)
					If (ShouldShowMessageBox(exc)) Then
						Dim initalLogMsg = CommonServiceProviders.MessageBox.LogMessages
						CommonServiceProviders.MessageBox.LogMessages = False
						CommonServiceProviders.MessageBox.ShowWarning(warnMessage, "")
						CommonServiceProviders.MessageBox.LogMessages = initalLogMsg
					Else
						' Handled exceptions are still written to the log at warning level with
						' the composed text.
						CommonServiceProviders.Logger.Warning(warnMessage, Nothing)
					End If
				End SyncLock
			Catch ex As Exception
				CommonServiceProviders.Logger.Fatal("Unknown Error in Application Exception Handlers: " & warn & vbNewLine & exc.ToString, ex)
				If (DebugMode()) Then
					CommonServiceProviders.Logger.Fatal("FOR DEBUG: ERROR IN APPLICATIOON EXCEPTION HANDLER: " & ex.ToString & vbNewLine & warn & vbNewLine & warn.ToString, Nothing)
					Throw
				End If
			End Try
		End Sub

		Public Sub HandleWarningException(exc As System.Exception) Implements IExceptionHandlers.HandleWarningException
			Try
				HandleWarningException("", exc)
			Catch ex As Exception
				MsgBox("FATAL: " & ex.ToString)
			End Try
		End Sub

		Public Overridable Sub HandleDebugException(msgDebug As String, exc As System.Exception) Implements IExceptionHandlers.HandleDebugException
			Try
				SyncLock _syncObject
					CommonServiceProviders.Logger.Debug("Application Exception Handlers: " & msgDebug, exc)
					Dim errMessage As String = BuildErrorMessage(msgDebug, exc)
					' Unlike the other handlers, a debug exception reaches the user only in debug
					' mode. In release mode it is logged at debug level only.
					If (DebugMode() AndAlso ShouldShowMessageBox(exc)) Then
						Dim initalLogMsg = CommonServiceProviders.MessageBox.LogMessages
						CommonServiceProviders.MessageBox.LogMessages = False
						CommonServiceProviders.MessageBox.ShowError(errMessage, "")
						CommonServiceProviders.MessageBox.LogMessages = initalLogMsg
					Else
						'Don't show it but log it
						CommonServiceProviders.Logger.Debug(errMessage, Nothing)
					End If
				End SyncLock
			Catch ex As Exception
				CommonServiceProviders.Logger.Fatal("Unknown Error in Application Exception Handlers: " & msgDebug & vbNewLine & exc.ToString, ex)
				If (DebugMode()) Then 'Hide important debug error within Release/live version
					CommonServiceProviders.Logger.Fatal("FOR DEBUG: ERROR IN APPLICATIOON EXCEPTION HANDLER: " & ex.ToString & vbNewLine & msgDebug & vbNewLine & msgDebug.ToString, Nothing)
					Throw
				End If
			End Try
		End Sub
		Public Overridable Sub HandleDebugException(exc As System.Exception) Implements IExceptionHandlers.HandleDebugException
			Try
				HandleDebugException("", exc)
			Catch ex As Exception
				MsgBox("FATAL: " & ex.ToString)
			End Try
		End Sub
	End Class
End Namespace
