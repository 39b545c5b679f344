' WCF service contract for a SOAP product registration service with two operations, CheckOrder and
' Uninstall. Each has a blocking form and a Task-returning form that share one SOAP action, so
' both map to the same operation on the wire. Requests and responses are wrapped in dedicated
' message types.
Option Strict Off
Option Explicit On

Imports System
Imports System.Xml.Serialization
Imports System.ServiceModel

Namespace WebServices
    
    ''' <summary>
    ''' ConfigurationName ties this contract to an endpoint entry with that name in the
    ''' application's WCF configuration.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="WebServices.ProductRegistrationSoap")>  _
    Public Interface ProductRegistrationSoap
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/CheckOrder", ReplyAction:="*")>  _
        Function CheckOrder(ByVal request As AlreLor.WebServices.CheckOrderRequest) As AlreLor.WebServices.CheckOrderResponse
        
        ''' <summary>
        ''' Same Action as CheckOrder, so the Task-returning form calls the same operation without
        ''' blocking the caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/CheckOrder", ReplyAction:="*")>  _
        Function CheckOrderAsync(ByVal request As AlreLor.WebServices.CheckOrderRequest) As System.Threading.Tasks.Task(Of AlreLor.WebServices.CheckOrderResponse)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/Uninstall", ReplyAction:="*")>  _
        Function Uninstall(ByVal request As AlreLor.WebServices.UninstallRequest) As AlreLor.WebServices.UninstallResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/Uninstall", ReplyAction:="*")>  _
        Function UninstallAsync(ByVal request As AlreLor.WebServices.UninstallRequest) As System.Threading.Tasks.Task(Of AlreLor.WebServices.UninstallResponse)
        
    End Interface
    
End Namespace
