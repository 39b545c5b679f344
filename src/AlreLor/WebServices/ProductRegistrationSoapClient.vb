' Describes the registration service's two SOAP operations, CheckOrder and Uninstall, as WCF
' message contracts, together with a client for them. Each request is wrapped in an element named
' after its operation, with its fields serialized in their Order numbers, and each response wraps
' one string. ProductRegistrationSoapClient forwards every call to the ClientBase channel for the
' ProductRegistrationSoap contract. Its string overloads build the request and unwrap the result,
' and LicenseHelpersService uses the CheckOrder one.
Imports System.ServiceModel

Namespace WebServices

    ''' <summary>
    ''' The wrapper name, namespace and member namespaces make up the XML the service receives, so
    ''' they must match what the service expects.
    ''' </summary>
    <MessageContract(WrapperName:="CheckOrder", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)>
    Public Class CheckOrderRequest
        ''' <summary>
        ''' Order fixes the element sequence in the body, from ApplicationCode at 0 to CompanyName
        ''' at 5; renumbering changes the message.
        ''' </summary>
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=0)> Public ApplicationCode As String
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=1)> Public Version As String
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=2)> Public OrderID As String
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=3)> Public RegCode As String
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=4)> Public UserName As String
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=5)> Public CompanyName As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The parameter names repeat the field names, so Me. is needed to reach the fields.
        ''' </summary>
        Public Sub New(ApplicationCode As String, Version As String, OrderID As String, RegCode As String, UserName As String, CompanyName As String)
            Me.ApplicationCode = ApplicationCode
            Me.Version = Version
            Me.OrderID = OrderID
            Me.RegCode = RegCode
            Me.UserName = UserName
            Me.CompanyName = CompanyName
        End Sub
    End Class

    <MessageContract(WrapperName:="CheckOrderResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)>
    Public Class CheckOrderResponse
        ''' <summary>
        ''' A missing result element leaves this Nothing, which RegisterApplication treats as a
        ''' refusal.
        ''' </summary>
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=0)> Public CheckOrderResult As String

        Public Sub New()
        End Sub

        Public Sub New(CheckOrderResult As String)
            Me.CheckOrderResult = CheckOrderResult
        End Sub
    End Class

    ''' <summary>
    ''' Uninstall sends the first four CheckOrder fields, without user or company name.
    ''' </summary>
    <MessageContract(WrapperName:="Uninstall", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)>
    Public Class UninstallRequest
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=0)> Public ApplicationCode As String
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=1)> Public Version As String
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=2)> Public OrderID As String
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=3)> Public RegCode As String

        Public Sub New()
        End Sub

        Public Sub New(ApplicationCode As String, Version As String, OrderID As String, RegCode As String)
            Me.ApplicationCode = ApplicationCode
            Me.Version = Version
            Me.OrderID = OrderID
            Me.RegCode = RegCode
        End Sub
    End Class

    <MessageContract(WrapperName:="UninstallResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)>
    Public Class UninstallResponse
        <MessageBodyMember([Namespace]:="http://tempuri.org/", Order:=0)> Public UninstallResult As String

        Public Sub New()
        End Sub

        Public Sub New(UninstallResult As String)
            Me.UninstallResult = UninstallResult
        End Sub
    End Class

    ''' <summary>
    ''' SOAP client of the registration service.
    ''' </summary>
    Public Class ProductRegistrationSoapClient
        Inherits ClientBase(Of ProductRegistrationSoap)
        Implements ProductRegistrationSoap

        ''' <summary>
        ''' Binding and address come from the caller, as GetRegistrationWebService supplies them, so
        ''' no configuration-file endpoint is involved.
        ''' </summary>
        Public Sub New(binding As Channels.Binding, remoteAddress As EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function CheckOrder(request As CheckOrderRequest) As CheckOrderResponse Implements ProductRegistrationSoap.CheckOrder
            ' ClientBase opens the channel on first use when Open was not called; service faults
            ' surface here as exceptions.
            Return Channel.CheckOrder(request)
        End Function

        ''' <summary>
        ''' Faults of the async calls surface when the returned task is awaited.
        ''' </summary>
        Public Function CheckOrderAsync(request As CheckOrderRequest) As Task(Of CheckOrderResponse) Implements ProductRegistrationSoap.CheckOrderAsync
            Return Channel.CheckOrderAsync(request)
        End Function

        Public Function Uninstall(request As UninstallRequest) As UninstallResponse Implements ProductRegistrationSoap.Uninstall
            Return Channel.Uninstall(request)
        End Function

        Public Function UninstallAsync(request As UninstallRequest) As Task(Of UninstallResponse) Implements ProductRegistrationSoap.UninstallAsync
            Return Channel.UninstallAsync(request)
        End Function

        Public Function CheckOrder(ApplicationCode As String, Version As String, OrderID As String, RegCode As String, UserName As String, CompanyName As String) As String
            ' Builds the six-field request in the order given and returns only the result string.
            Return CheckOrder(New CheckOrderRequest(ApplicationCode, Version, OrderID, RegCode, UserName, CompanyName)).CheckOrderResult
        End Function

        Public Function Uninstall(ApplicationCode As String, Version As String, OrderID As String, RegCode As String) As String
            Return Uninstall(New UninstallRequest(ApplicationCode, Version, OrderID, RegCode)).UninstallResult
        End Function
    End Class
End Namespace
