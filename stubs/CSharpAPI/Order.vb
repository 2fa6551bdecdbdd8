' Stand-in for IBApi.Order of the broker's TWS API client (not served): the order fields garleDor
' reads and writes.
Public Class Order
    Public Property OrderId As Integer
    Public Property ClientId As Integer
    Public Property Account As String
    Public Property Action As String
    Public Property OrderType As String
    Public Property TotalQuantity As Double
    Public Property LmtPrice As Double
    Public Property AuxPrice As Double
    Public Property AllOrNone As Boolean
End Class
