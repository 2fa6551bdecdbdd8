' Stand-in for IBApi.EWrapper of the broker's TWS API client (not served): the callbacks through
' which the client answers; this stand-in only ever reports errors.
Public Interface EWrapper
    Sub [error](id As Integer, errorCode As Integer, errorMsg As String)
    Sub connectionClosed()
End Interface
