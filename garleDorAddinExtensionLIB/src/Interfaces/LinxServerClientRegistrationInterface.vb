Imports System.ServiceModel

Namespace Interfaces

    ''' <summary>A client's subscription to the order events of the running program.</summary>
    <ServiceContract(CallbackContract:=GetType(LinxClientCallBack))>
    Public Interface LinxServerClientRegistrationInterface
        <OperationContract()> Function SubscribeToEvents() As Response.GenericResponse(Of Boolean)
        <OperationContract()> Function UnSubscribeToEvents() As Response.GenericResponse(Of Boolean)
    End Interface

End Namespace
