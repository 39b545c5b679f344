' Contract for alert popups whose overloads take text with an optional caption, image and delay in
' seconds, plus an Action handed to the implementation; the Info and Help variants take no image.
Imports System.Drawing

Namespace Services.UI
Public Interface IAlertNotfications
    Sub ShowAlertInformation(ByVal caption As String, ByVal info As String, ByVal image As Image, ByVal delayInSeconds As Int32, ByVal action As Action)

    Sub ShowAlertInformation(ByVal info As String, ByVal image As Image, ByVal action As Action)
    Sub ShowAlertInformation(ByVal info As String, ByVal action As Action)
    Sub ShowAlertInformationInfo(ByVal info As String, ByVal action As Action)
    Sub ShowAlertInformationInfo(ByVal info As String, ByVal delayInSeconds As Integer, ByVal action As Action)
    Sub ShowAlertInformationHelp(ByVal info As String, ByVal action As Action)
    Sub ShowAlertInformationHelp(ByVal info As String, ByVal delayInSeconds As Integer, ByVal action As Action)
    Sub ShowAlertInformation(ByVal info As String, ByVal image As Image, ByVal delayInSeconds As Integer, ByVal action As Action)

End Interface
End Namespace
