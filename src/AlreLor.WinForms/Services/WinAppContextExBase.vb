' Adds license acceptance to the application context. Reading IsEulaAccepted returns True once
' acceptance is found in configuration or given in a dialog, and that result is cached in the
' instance. A refusal shows a warning and then throws, so callers get an exception rather than
' False.
Imports AlreLor.CommonServiceProviders
Imports AlreLor.Services.RunningApplication
Imports AlreLor.WinForms.Services
Namespace Services
    ''' <summary>
    ''' Base class for application context (host specific helper for initializing service providers and printing to the output).
    ''' </summary>
    Public Class WinAppContextExBase
        Inherits AppContextExBase

        Public Sub New()
            MyBase.New
        End Sub
        ''' <summary>
        ''' Nothing means not yet checked. Only True short-circuits later reads, so a False left by
        ''' an earlier failed read makes the next read check again.
        ''' </summary>
        Private m_bEulaAccepted As Boolean? = Nothing
        ''' <summary>
        ''' Asks user if don't accepted the license
        ''' </summary>
        Public Overrides ReadOnly Property IsEulaAccepted As Boolean
            Get
                If m_bEulaAccepted.HasValue AndAlso m_bEulaAccepted.Value Then
                    Return True
                Else
                    m_bEulaAccepted = False
                    ' The key is built from AppContext.ApplicationNameAndVersion, so acceptance is
                    ' stored per distinct value of that string. A stored value that is not
                    ' True/False text makes Boolean.Parse throw.
                    Dim sEulaAccepted = Configuration.GetConfig($"EulaIsAccepted_{AppContext.ApplicationNameAndVersion}")?.ToString()
                    If Not String.IsNullOrWhiteSpace(sEulaAccepted) AndAlso Boolean.Parse(sEulaAccepted) Then
                        m_bEulaAccepted = True
                        Return True
                    Else
                        Dim sMessageQuestion As String = $"Please read and understand the license agreement fully before clicking the ""Yes"" or ""I Agree"" button, downloading or using {AppContext.ApplicationName}. This is an agreement between you, the end-user, and the author of {AppContext.ApplicationName}. By installing and/or using this software you are agreeing to be bound by the terms of this agreement. If you do not agree with the terms of this license agreement, the software must be removed, including any installation files and archival files. Do you agree with the terms and conditions in <href=opendocument:Latest.EULA.rtf>this license agreement</href>? If you accept the license agreement, answer ""YES""."
                        ' The question embeds an opendocument: link to the license file. Only
                        ' DialogResult.Yes counts as acceptance; any other answer takes the
                        ' refusal branch.
                        Dim answer = frmQuestionHtmlForm.ShowQuestionDialog(Nothing, sMessageQuestion, "Please read and understand this license agreement")
                        If answer = DialogResult.Yes Then
                            ' Acceptance is saved before being cached, so later runs read it from
                            ' configuration without asking.
                            Configuration.SetConfig($"EulaIsAccepted_{AppContext.ApplicationNameAndVersion}", True)
                            m_bEulaAccepted = True
                        Else
                            sMessageQuestion = $"You are not allowed to use {AppContext.ApplicationName} without accepting the license agreement. If you do not agree with the terms of this license agreement, the software must be removed, including any installation files and archival files."
                            MessageBox.ShowWarning(sMessageQuestion, "")
                            Throw New Exception(sMessageQuestion)
                        End If
                        Return m_bEulaAccepted.Value
                    End If
                End If
            End Get
        End Property

    End Class
End Namespace
