' Stand-in for IBApi.EClientSocket of the broker's TWS API client (not served). No trading
' workstation is reached from here: eConnect reports through the wrapper that it could not
' connect, and every request answers "not connected".
Public Class EClientSocket
    Public Const ConnectFailed As Integer = 502
    Public Const NotConnected As Integer = 504

    Private ReadOnly _wrapper As EWrapper

    Public Sub New(wrapper As EWrapper)
        _wrapper = wrapper
    End Sub

    Public Function IsConnected() As Boolean
        ' Always False in this stub, even after eConnect, unlike the real client, which reports
        ' whether its socket is connected.
        Return False
    End Function

    Public Sub eConnect(host As String, port As Integer, clientId As Integer)
        _wrapper.error(-1, ConnectFailed, String.Format("Couldn't connect to TWS at {0}:{1}: this build has no TWS client.", host, port))
    End Sub

    Public Sub eDisconnect()
        _wrapper.connectionClosed()
    End Sub

    Public Sub reqMktData(tickerId As Integer, contract As Contract, genericTickList As String, snapshot As Boolean, mktDataOptions As List(Of TagValue))
        _wrapper.error(tickerId, NotConnected, "Not connected")
    End Sub

    Public Sub reqAccountSummary(reqId As Integer, group As String, tags As String)
        _wrapper.error(reqId, NotConnected, "Not connected")
    End Sub

    Public Sub reqManagedAccts()
        _wrapper.error(-1, NotConnected, "Not connected")
    End Sub

    Public Sub placeOrder(id As Integer, contract As Contract, order As Order)
        _wrapper.error(id, NotConnected, "Not connected")
    End Sub

    Public Sub cancelOrder(orderId As Integer)
        _wrapper.error(orderId, NotConnected, "Not connected")
    End Sub

    Public Sub reqAllOpenOrders()
        _wrapper.error(-1, NotConnected, "Not connected")
    End Sub

    Public Sub reqPositions()
        _wrapper.error(-1, NotConnected, "Not connected")
    End Sub

    Public Sub reqHistoricalData(tickerId As Integer, contract As Contract, endDateTime As String, durationString As String, barSizeSetting As String, whatToShow As String, useRTH As Integer, formatDate As Integer, chartOptions As List(Of TagValue))
        _wrapper.error(tickerId, NotConnected, "Not connected")
    End Sub

    Public Sub reqMarketDepth(tickerId As Integer, contract As Contract, numRows As Integer, mktDepthOptions As List(Of TagValue))
        _wrapper.error(tickerId, NotConnected, "Not connected")
    End Sub
End Class
