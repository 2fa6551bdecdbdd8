' Stand-in for IBApi.EWrapper of the broker's TWS API client (not served): the callbacks through
' which the client answers (errors, market data ticks, history bars and their end, positions,
' account summary values, order status, the managed accounts). This stand-in's socket connects to
' nothing, so it only ever calls error and connectionClosed.
Public Interface EWrapper
    Sub [error](id As Integer, errorCode As Integer, errorMsg As String)
    Sub connectionClosed()
    Sub tickPrice(tickerId As Integer, field As Integer, price As Double, canAutoExecute As Integer)
    Sub tickSize(tickerId As Integer, field As Integer, size As Integer)
    Sub tickSnapshotEnd(tickerId As Integer)
    Sub historicalData(reqId As Integer, [date] As String, open As Double, high As Double, low As Double, close As Double, volume As Integer, count As Integer, WAP As Double, hasGaps As Boolean)
    Sub historicalDataEnd(reqId As Integer, start As String, [end] As String)
    Sub position(account As String, contract As Contract, pos As Double, avgCost As Double)
    Sub accountSummary(reqId As Integer, account As String, tag As String, value As String, currency As String)
    Sub accountSummaryEnd(reqId As Integer)
    Sub orderStatus(orderId As Integer, status As String, filled As Double, remaining As Double, avgFillPrice As Double, permId As Integer, parentId As Integer, lastFillPrice As Double, clientId As Integer, whyHeld As String)
    Sub managedAccounts(accountsList As String)
End Interface
