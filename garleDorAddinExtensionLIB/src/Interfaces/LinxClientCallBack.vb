Imports System.ServiceModel

Namespace Interfaces

    ''' <summary>
    ''' The order events the Linx host sends to each client subscribed through LinxMonitor. One way:
    ''' the host does not wait on its clients.
    ''' </summary>
    Public Interface LinxClientCallBack
        <OperationContract(IsOneWay:=True)> Sub Send_OrderCancelledEvent(e As Response.GenericResponse(Of Abstracts.OrderList))
        <OperationContract(IsOneWay:=True)> Sub Send_OrderPlacedEvent(e As Response.GenericResponse(Of Abstracts.OrderList))
        <OperationContract(IsOneWay:=True)> Sub Send_OrderRejectedEvent(e As Response.GenericResponse(Of Abstracts.OrderList))
    End Interface

End Namespace
