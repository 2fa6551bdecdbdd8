' Stand-in for IBApi.Contract of the broker's TWS API client (not served): the instrument an order
' or a market data request names. garleDor saves it in its symbol mappings through its properties.
Public Class Contract
    Public Property Symbol As String
    Public Property LocalSymbol As String
    Public Property SecType As String
    Public Property Exchange As String
    Public Property Currency As String
    Public Property Multiplier As String
End Class
