''' <summary>
''' The kinds of order event the program tracks for Linx clients. The order application sends
''' OrderCancelled, OrderRejected and OrderPlaced to the subscribed clients and ignores the others.
''' </summary>
Public NotInheritable Class LinxClientCallBackEvent

    Public Enum EnumEventType
        OrderCancelled
        OrderRejected
        OrderPlaced
        LinxClientCallBackEventRejected
        LinxClientCallBackEventCancel
        LinxClientCallBackEventSuccess
    End Enum

End Class
