' Defines a WCF duplex contract: clients call RegisterClient, UnRegisterClient and NotifyServer,
' and the service pushes EventDataType values back through the callback interface. Every operation
' is one-way, so callers get no reply and no fault back from the service.
Imports System.CodeDom.Compiler
Imports System.ServiceModel

Namespace Webservices
    ''' <summary>
    ''' CallbackContract ties IBroadcastorServiceCallback to this contract, so a channel to it must
    ''' be opened as a duplex channel that supplies a callback object.
    ''' </summary>
    <GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
    <ServiceContractAttribute(ConfigurationName:="Webservices.IBroadcastorService", CallbackContract:=GetType(IBroadcastorServiceCallback))>
    Public Interface IBroadcastorService

        <OperationContractAttribute(IsOneWay:=True, Action:="http://tempuri.org/IBroadcastorService/RegisterClient")>
        Sub RegisterClient(ByVal clientName As String)

        <OperationContractAttribute(IsOneWay:=True, Action:="http://tempuri.org/IBroadcastorService/UnRegisterClient")>
        Sub UnRegisterClient(ByVal clientName As String)

        <OperationContractAttribute(IsOneWay:=True, Action:="http://tempuri.org/IBroadcastorService/NotifyServer")>
        Sub NotifyServer(ByVal eventData As EventDataType)
    End Interface

    <GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
    Public Interface IBroadcastorServiceCallback

        <OperationContractAttribute(IsOneWay:=True, Action:="http://tempuri.org/IBroadcastorService/BroadcastToClient")>
        Sub BroadcastToClient(ByVal eventData As EventDataType)

    End Interface
End Namespace
