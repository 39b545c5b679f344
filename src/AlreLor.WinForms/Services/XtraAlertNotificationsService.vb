' Shows desktop alert pop-ups through a producer/consumer queue. The ShowAlertInformation
' overloads fill an Alerts record and add it to a BlockingCollection. One background task consumes
' the records in order. For each alert it builds an AlertControl, shows it on the UI thread over
' the main form and waits 500 ms before the next. The task starts only once the main form raises
' Shown, and Dispose ends it through CompleteAdding. Alerts are skipped while message boxes are
' suppressed, both when queued and when consumed.
Imports AlreLor.Services.UI
Imports DevExpress.XtraBars.Alerter
Imports System.Threading
Imports DevExpress.Utils.Animation
Imports System.Collections.Concurrent

Namespace Services
    Public Class XtraAlertNotificationsService
        Implements AlreLor.Services.UI.IAlertNotfications, IDisposable
        ''' <summary>
        ''' One queued alert. delay is in milliseconds, and autoHigh turns on AutoHeight for long
        ''' text.
        ''' </summary>
        Private Class Alerts
            Public caption As String
            Public info As String
            Public image As Image
            Public delay As Integer
            Public action As Action
            Public autoHigh As Boolean = False
        End Class

        ''' <summary>
        ''' Unbounded, so Add never blocks the caller. The consumer waits inside
        ''' GetConsumingEnumerable until an item arrives or adding is completed.
        ''' </summary>
        Private m_AlertsQue As New BlockingCollection(Of Alerts)()
        Private _MainForm As Form = Nothing

        ''' <summary>
        ''' keeps thread running - which simulates createing one thread only
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub StartAlertQueProcessing()
            ' Runs ConsumeAlertQue on a pool task. The loop blocks there for as long as the
            ' collection stays open.
            Task.Factory.StartNew(Sub() ConsumeAlertQue())
        End Sub


        Private Sub ConsumeAlertQue()
            ' Yields items in queue order. The loop ends only after CompleteAdding and once the
            ' remaining items are taken.
            For Each alert As Alerts In m_AlertsQue.GetConsumingEnumerable
                ' Returning ends the consumer for good, so anything queued later is never shown.
                If _MainForm Is Nothing Then
                    Return
                End If
                ' Checked again here because suppression may have been switched on after the alert
                ' was queued; such alerts are discarded, not kept back.
                If GlobalProperties.MessageBoxes.SuppressMessageBoxes Then
                    Continue For
                End If


                Dim alertToShow As Alerts = Nothing
                Try
                    alertToShow = alert
                Catch ex As Exception
                End Try
                If alertToShow Is Nothing Then
                    Continue For
                End If
                Try

                    ' A new AlertControl for each alert keeps that alert's delay, height and click
                    ' handler from carrying over to others.
                    Dim alertControl1 As New AlertControl()
                    alertControl1.AutoHeight = alertToShow.autoHigh
                    alertControl1.ShowToolTips = True
                    alertControl1.FormShowingEffect = AlertFormShowingEffect.FadeIn
                    alertControl1.AutoFormDelay = alertToShow.delay
                    If alertToShow.action Is Nothing Then
                        alertControl1.AllowHotTrack = False
                    Else
                        ' A click closes the first form of this alert's control and then runs the
                        ' caller's action. Without an action no handler is attached and hot
                        ' tracking is turned off.
                        AddHandler alertControl1.AlertClick, Sub(sender, e)
                                                                 ' Close the alert.
                                                                 Dim form As AlertForm = DirectCast(alertControl1.AlertFormList(0), AlertForm)
                                                                 form.Close()

                                                                 alertToShow.action.Invoke()

                                                             End Sub
                    End If
                    ' The show call is marshalled through the active form if there is one,
                    ' otherwise through the main form. In both cases the alert is shown over
                    ' _MainForm.
                    If Form.ActiveForm IsNot Nothing Then
                        Form.ActiveForm.CallOnUIThread(Sub()
                                                           If _MainForm IsNot Nothing Then
                                                               alertControl1.Show(_MainForm, alertToShow.caption, alertToShow.info, alertToShow.image)
                                                           End If

                                                       End Sub)
                    Else
                        _MainForm.CallOnUIThread(Sub()
                                                     If _MainForm IsNot Nothing Then
                                                         alertControl1.Show(_MainForm, alertToShow.caption, alertToShow.info, alertToShow.image)
                                                     End If
                                                 End Sub)
                    End If

                    ' The pause spaces out consecutive alerts so a burst of queued items does not
                    ' pop up all at once.
                    Thread.Sleep(500)

                Catch ex As Exception
                    ' A failure with one alert is passed to the debug exception handler, and the
                    ' loop moves on to the next alert.
                    GlobalProperties.ExceptionHandler.HandleDebugException(ex)
                End Try
            Next
        End Sub


        Public Sub New(mainform As Form)
            If mainform IsNot Nothing Then
                _MainForm = mainform
                ' Starting the consumer on Shown means the main form is already displayed before
                ' any UI-thread call is made. With a Nothing form nothing starts, so queued alerts
                ' are never shown.
                AddHandler _MainForm.Shown, Sub(s As Object, e As EventArgs)

                                                StartAlertQueProcessing()
                                            End Sub
            End If


        End Sub

        Public Sub ShowAlertInformation(caption As String, info As String, image As Image, delayInSeconds As Integer, action As Action) Implements IAlertNotfications.ShowAlertInformation
            If GlobalProperties.MessageBoxes.SuppressMessageBoxes Then
                Return
            End If
            ' The delay in seconds becomes milliseconds, so 10 becomes 10000. The image is cloned,
            ' so the caller may dispose its own. Text longer than 200 characters turns on
            ' AutoHeight. image and info must not be Nothing here.
            m_AlertsQue.Add(New Alerts() With {.action = action, .caption = caption, .delay = (delayInSeconds * 1000), .image = image.Clone(), .info = info,
                                               .autoHigh = (info.Length > 200)})

        End Sub

        Public Sub ShowAlertInformation(info As String, image As Image, action As Action) Implements IAlertNotfications.ShowAlertInformation
            If GlobalProperties.MessageBoxes.SuppressMessageBoxes Then
                Return
            End If
            ' Uses the application name with " - Info" as caption and a 10-second delay.
            ShowAlertInformation(GlobalProperties.AppContext.ApplicationName & " - Info", info, image, 10, action)
        End Sub

        Public Sub ShowAlertInformation(info As String, action As Action) Implements IAlertNotfications.ShowAlertInformation
            If GlobalProperties.MessageBoxes.SuppressMessageBoxes Then
                Return
            End If
            ' Like the overload above, but the icon is the 32x32 "suggestion" image from the
            ' global image service.
            ShowAlertInformation(GlobalProperties.AppContext.ApplicationName & " - Info", info, GlobalProperties.GlobalImages.GetImage32x32("suggestion"), 10, action)
        End Sub


        Public Sub ShowAlertInformationInfo(info As String, action As Action) Implements IAlertNotfications.ShowAlertInformationInfo
            If GlobalProperties.MessageBoxes.SuppressMessageBoxes Then
                Return
            End If
            ' Same defaults as ShowAlertInformation(info, action), but with the "info" icon.
            ShowAlertInformation(GlobalProperties.AppContext.ApplicationName & " - Info", info, GlobalProperties.GlobalImages.GetImage32x32("info"), 10, action)
        End Sub

        Public Sub ShowAlertInformationInfo(info As String, delayInSeconds As Integer, action As Action) Implements IAlertNotfications.ShowAlertInformationInfo
            If GlobalProperties.MessageBoxes.SuppressMessageBoxes Then
                Return
            End If
            ShowAlertInformation(GlobalProperties.AppContext.ApplicationName & " - Info", info, GlobalProperties.GlobalImages.GetImage32x32("info"), delayInSeconds, action)
        End Sub

        Public Sub ShowAlertInformationHelp(info As String, action As Action) Implements IAlertNotfications.ShowAlertInformationHelp
            If GlobalProperties.MessageBoxes.SuppressMessageBoxes Then
                Return
            End If
            ' Help alerts use the " - Help" caption and the "help" icon, with the usual 10-second
            ' delay.
            ShowAlertInformation(GlobalProperties.AppContext.ApplicationName & " - Help", info, GlobalProperties.GlobalImages.GetImage32x32("help"), 10, action)
        End Sub

        Public Sub ShowAlertInformationHelp(info As String, delayInSeconds As Integer, action As Action) Implements IAlertNotfications.ShowAlertInformationHelp
            If GlobalProperties.MessageBoxes.SuppressMessageBoxes Then
                Return
            End If
            ShowAlertInformation(GlobalProperties.AppContext.ApplicationName & " - Help", info, GlobalProperties.GlobalImages.GetImage32x32("help"), delayInSeconds, action)
        End Sub


        Friend Sub ShowAlertInformation(info As String, image As Image, delayInSeconds As Integer, action As Action) Implements IAlertNotfications.ShowAlertInformation
            If GlobalProperties.MessageBoxes.SuppressMessageBoxes Then
                Return
            End If
            ' Same as the full overload with the " - Info" caption, but the caller chooses both
            ' image and delay.
            ShowAlertInformation(GlobalProperties.AppContext.ApplicationName & " - Info", info, image, delayInSeconds, action)
        End Sub

        Private disposedValue As Boolean
        ''' <summary>
        ''' CompleteAdding runs only on an explicit Dispose. It lets the consumer drain what is
        ''' queued and then exit, and any later Add throws InvalidOperationException.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    m_AlertsQue.CompleteAdding()
                End If




            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)


        End Sub
    End Class
End Namespace
