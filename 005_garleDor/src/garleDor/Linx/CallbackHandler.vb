Imports garleDor.Interfaces

Namespace garleDor.Linx
    ''' <summary>
    ''' With no synchronization context and Multiple concurrency, WCF runs these callbacks on its
    ''' own threads and may run several at once, so subscribers to the events below must cope with
    ''' concurrent calls.
    ''' </summary>
    <ServiceModel.CallbackBehaviorAttribute(
        UseSynchronizationContext:=False,
        ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple)>
    Public Class CallbackHandler
        Implements LinxClientCallBack

        Public Event OnOrderCancelledEvent(e As Response.GenericResponse(Of Abstracts.OrderList))
        ''' <summary>
        ''' The service calls each Send_ method through the duplex channel, and the method re-raises
        ''' the payload unchanged as its matching event, which LinxClient listens to and raises
        ''' again to its own subscribers.
        ''' </summary>
        Public Sub Send_OrderCancelledEvent(e As Response.GenericResponse(Of Abstracts.OrderList)) Implements LinxClientCallBack.Send_OrderCancelledEvent
            RaiseEvent OnOrderCancelledEvent(e)
        End Sub

        Public Event OnOrderPlacedEvent(e As Response.GenericResponse(Of Abstracts.OrderList))
        Public Sub Send_OrderPlacedEvent(e As Response.GenericResponse(Of Abstracts.OrderList)) Implements LinxClientCallBack.Send_OrderPlacedEvent
            RaiseEvent OnOrderPlacedEvent(e)
        End Sub

        Public Event OnOrderRejectedEvent(e As Response.GenericResponse(Of Abstracts.OrderList))
        Public Sub Send_OrderRejectedEvent(e As Response.GenericResponse(Of Abstracts.OrderList)) Implements LinxClientCallBack.Send_OrderRejectedEvent
            RaiseEvent OnOrderRejectedEvent(e)
        End Sub
    End Class
End Namespace
