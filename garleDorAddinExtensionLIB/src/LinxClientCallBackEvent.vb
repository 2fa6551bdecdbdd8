''' <summary>
''' The kinds of order event the program tracks for Linx clients. The order application sends
''' OrderCancelled, OrderRejected and OrderPlaced to the subscribed clients; the LinxClientCallBackEvent*
''' names are the same three events under the names the order responses use.
''' </summary>
Public NotInheritable Class LinxClientCallBackEvent

    Public Enum EnumEventType
        OrderCancelled
        OrderRejected
        OrderPlaced
        LinxClientCallBackEventRejected = OrderRejected
        LinxClientCallBackEventCancel = OrderCancelled
        LinxClientCallBackEventSuccess = OrderPlaced
    End Enum

End Class
