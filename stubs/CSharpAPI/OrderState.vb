' Stand-in for IBApi.OrderState of the broker's TWS API client (not served): an order's status text.
Public Class OrderState
    Public Property Status As String
End Class
