Imports garleDor.Abstracts
Imports garleDor.Data
Imports garleDor.Provider

Namespace DataProvider
    ''' <summary>
    ''' The Interactive Brokers provider's link to TWS or IB Gateway: the connection settings, the
    ''' API socket (clientSocket) and its callbacks (EWrapper), the market data and book
    ''' subscriptions, and the streams of answers. Errors TWS reports for a request come back on
    ''' that request's result.
    ''' </summary>
    Public NotInheritable Class IBClient
        Implements IBApi.EWrapper

        ''' <summary>The account summary tags asked for; each name is a TWS tag.</summary>
        Enum EnumAccountSummaryTags
            ''' <summary>
            ''' Each member's name is matched by NameOf against the tag TWS sends back in
            ''' accountSummary, so renaming one stops its value being stored; AccountType has no
            ''' case there and is ignored.
            ''' </summary>
            AccountType
            NetLiquidation
            TotalCashValue
            SettledCash
            BuyingPower
            EquityWithLoanValue
            GrossPositionValue
            MaintMarginReq
            AvailableFunds
        End Enum

        ''' <summary>
        ''' Raised from the TWS callbacks with quotes, balances and accounts, so handlers run on
        ''' whatever thread delivers those callbacks.
        ''' </summary>
        Public Event OnDataReceived(ByVal n As SuperBaseAbstract)

        Public Property Connection As New IBConnectivityInfo
        Public Property Broker As InteractiveBrokersProvider
        ''' <summary>
        ''' Created in the constructor with this instance as its EWrapper, so every reply from TWS
        ''' lands in the callback methods below.
        ''' </summary>
        Public ReadOnly clientSocket As IBApi.EClientSocket

        ''' <summary>
        ''' Set when an order is placed or its status changes, and cleared by RequestOrderList, so a
        ''' poller can tell whether the order lists need reading again.
        ''' </summary>
        Public Property HasOrderListChanges As Boolean
        Public Property HasPostionUpdates As Boolean
        ''' <summary>Positions by account as TWS streams them.</summary>
        Public ReadOnly _AccountPositionStream As New Concurrent.ConcurrentDictionary(Of String, List(Of Generics.StreamingObject(Of AccountPosition)))

        ''' <summary>
        ''' Ticker and book subscriptions keyed by request id; error checks these keys to tell a
        ''' refused subscription from an error on any other request.
        ''' </summary>
        Private ReadOnly _Tickers As New Concurrent.ConcurrentDictionary(Of Integer, IBApi.Contract)
        Private ReadOnly _Books As New Concurrent.ConcurrentDictionary(Of Integer, IBApi.Contract)
        ''' <summary>
        ''' Order lists keyed by order id as text. Entries are added only by PlaceOrder, so
        ''' orderStatus updates only orders placed through this instance.
        ''' </summary>
        Private ReadOnly _Orders As New Concurrent.ConcurrentDictionary(Of String, OrderList)
        Private ReadOnly _Errors As New Concurrent.ConcurrentQueue(Of String)
        ''' <summary>
        ''' Shared by orders and history requests through GetNextOrderID, so an order id and a
        ''' history request id never come out equal.
        ''' </summary>
        Private _NextOrderID As Integer

        Public Sub New()
            clientSocket = New IBApi.EClientSocket(Me)
        End Sub

        ''' <summary>Connects to Connection's host, port and client id; what TWS reports comes back as errors.</summary>
        Public Function Connect() As Response.BasicResponse
            Dim r As New Response.BasicResponse
            ' Errors TWS reports while eConnect runs are copied onto the response; the connection
            ' state is read from the socket afterwards rather than assumed.
            Ask(Sub() clientSocket.eConnect(Connection.Host, Connection.Port, Connection.Client_ID)).ForEach(Sub(m) r.AddError(m))
            Connection.IsConnected = clientSocket.IsConnected
            ' TWS streams the positions (position) from here on.
            clientSocket.reqPositions()
            Return r
        End Function

        Public Function GetNextOrderID() As String
            ' Interlocked.Increment lets several threads take ids at once without any two getting
            ' the same number; the first id handed out is one more than the field's starting
            ' value.
            Return CStr(Threading.Interlocked.Increment(_NextOrderID))
        End Function

        Public Function PlaceOrder(ByVal e As Order) As OrderList
            Dim id = GetNextOrderID()
            Dim o = InteractiveBrokersProvider.ToOrder(e)
            o.OrderId = CInt(id)
            Dim c = Broker.ToContract(e.Quote)
            ' Only errors TWS reports during the placeOrder call are caught here; the order's
            ' later fate arrives through orderStatus.
            Dim errors = Ask(Sub() clientSocket.placeOrder(o.OrderId, c, o))
            ' The order list starts as PendingSubmit, since TWS has not yet confirmed anything at
            ' this point.
            Dim res = Broker.ToOrderList(o, c, New IBApi.OrderState With {.Status = InteractiveBrokersProvider.EnumIBOrderStatus.PendingSubmit.ToString})
            errors.ForEach(Sub(m) res.Errors.Add(m))
            ' Only an order placed without errors is kept, so a failed order never receives status
            ' updates and never counts as a change.
            If Not res.Errors.Any Then _Orders(id) = res : HasOrderListChanges = True
            Return res
        End Function

        Public Function PlaceOrderCancel(ByVal e As OrderList) As OrderList
            Dim id As Integer
            ' A non-numeric id cannot be a TWS order, so the error is added to the list itself and
            ' it is returned unchanged rather than throwing.
            If Not Integer.TryParse(e.orderId, id) Then
                e.Errors.Add("Not an order of TWS: " & e.orderId)
                Return e
            End If
            Ask(Sub() clientSocket.cancelOrder(id)).ForEach(Sub(m) e.Errors.Add(m))
            Return e
        End Function

        ''' <summary>Asks for the open orders and returns those known so far.</summary>
        Public Function RequestOrderList(ByVal e As String) As ProviderDataResponse(Of IEnumerable(Of OrderList))
            ' Cleared before reading, so a status change that arrives during the request sets the
            ' flag again and is not lost.
            HasOrderListChanges = False
            Dim errors = Ask(Sub() clientSocket.reqAllOpenOrders())
            ' In Visual Basic a string equals Nothing when it is empty too, so both Nothing and ""
            ' return the orders of all accounts. The list holds what is known now; answers to
            ' reqAllOpenOrders come later through callbacks.
            Dim l As IEnumerable(Of OrderList) = _Orders.Values.Where(Function(o) e = Nothing OrElse o.accountID = e).ToList
            Return New ProviderDataResponse(Of IEnumerable(Of OrderList))(l, If(errors.Any, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed, ProviderDataResponseStatus.EnumResponseStatus.Request_Success), String.Join(" ", errors))
        End Function

        ''' <summary>How long RequestChartData waits for TWS to end the history it asked for.</summary>
        Public Property HistoryTimeOut As TimeSpan = TimeSpan.FromSeconds(30)

        ''' <summary>Asks TWS for the bars and answers with those that historicalData brings until historicalDataEnd.</summary>
        Public Function RequestChartData(ByVal fr As HistQuoteDataBaseRequest) As Threading.Tasks.Task(Of ProviderDataResponse(Of HistoricalDataPointChain))
            ' Runs on a pool thread because waiting for historicalDataEnd blocks for up to
            ' HistoryTimeOut.
            Return Threading.Tasks.Task.Run(
                Function()
                    ' The request id comes from the order counter so it cannot clash with an order
                    ' id.
                    Dim id = CInt(GetNextOrderID())
                    Dim h As New History With {.Chain = New HistoricalDataPointChain(fr)}
                    ' Registered before the request is sent, so bars that arrive at once already
                    ' find their History.
                    _History(id) = h
                    Dim errors = Ask(Sub() clientSocket.reqHistoricalData(id, Broker.ToContract(fr.Quote), fr.EndTime.ToString("yyyyMMdd HH:mm:ss"), Broker.ToHistoryDuration(fr), Broker.ToHistoryBarSize(fr.Interval), "TRADES", 1, 1, New List(Of IBApi.TagValue)))
                    ' The wait is skipped when the request itself raised errors; ended is False
                    ' either on errors or when TWS does not end the history within HistoryTimeOut.
                    Dim ended = Not errors.Any AndAlso h.Ended.Wait(HistoryTimeOut)
                    ' Removed whatever the outcome, so bars that arrive late find no entry and are
                    ' ignored by historicalData.
                    _History.TryRemove(id, h)
                    If Not ended Then Return New ProviderDataResponse(Of HistoricalDataPointChain)(Nothing, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed, If(errors.Any, String.Join(" ", errors), "TWS sent no history in time."))
                    ' An ended request still succeeds when no bars came; IsDataReady decides
                    ' between the two success statuses.
                    Return New ProviderDataResponse(Of HistoricalDataPointChain)(h.Chain, If(h.Chain.IsDataReady, ProviderDataResponseStatus.EnumResponseStatus.Success, ProviderDataResponseStatus.EnumResponseStatus.Success_Although_No_DataReturned))
                End Function)
        End Function

        ''' <summary>The bars of one history request and whether TWS has ended it.</summary>
        Private Class History
            Public Chain As HistoricalDataPointChain
            ''' <summary>
            ''' Set by historicalDataEnd to wake the waiting RequestChartData task.
            ''' </summary>
            Public ReadOnly Ended As New Threading.ManualResetEventSlim
        End Class
        Private ReadOnly _History As New Concurrent.ConcurrentDictionary(Of Integer, History)
        Private ReadOnly _Quotes As New Concurrent.ConcurrentDictionary(Of Integer, Quote)
        Private ReadOnly _Balances As New Concurrent.ConcurrentDictionary(Of String, AccountBalance)

        Public Sub StartickerDataRecord(ByVal id As Integer, ByVal c As IBApi.Contract)
            _Tickers(id) = c
        End Sub

        Public Sub StarLOBDataRecord(ByVal id As Integer, ByVal c As IBApi.Contract, ByVal depth As Integer)
            _Books(id) = c
            ' Unlike tickers, the book subscription is sent to TWS here as well as recorded.
            clientSocket.reqMarketDepth(id, c, depth, New List(Of IBApi.TagValue))
        End Sub

        Public Function IsSubscribed(ByVal q As Quote, ByVal id As Integer) As Boolean
            ' Matches by symbol only, among every ticker recorded; the id parameter is not read.
            Return _Tickers.Values.Any(Function(c) CommonShared.StringEquals(c.Symbol, q.symbol))
        End Function

        Public Function IsSubscribed(ByVal l As LimitOrderBook) As Boolean
            Return _Books.Values.Any(Function(c) CommonShared.StringEquals(c.Symbol, l.Quote.symbol))
        End Function

        ''' <summary>Drops the subscriptions TWS refused, so they are asked for again.</summary>
        Public Sub UpdatePublishCurrentTickerState()
            ForgetRefused(_Tickers)
        End Sub

        Public Sub UpdatePublishCurrentLOBState()
            ForgetRefused(_Books)
        End Sub

        Private ReadOnly _Refused As New Concurrent.ConcurrentDictionary(Of Integer, Boolean)
        Private Sub ForgetRefused(ByVal d As Concurrent.ConcurrentDictionary(Of Integer, IBApi.Contract))
            Dim c As IBApi.Contract = Nothing
            ' Keys are copied with ToList before removal so the dictionary is not changed while it
            ' is being enumerated. Once removed, IsSubscribed returns False for that symbol and
            ' the subscription can be asked for again.
            For Each id In d.Keys.Where(Function(k) _Refused.ContainsKey(k)).ToList
                d.TryRemove(id, c)
            Next
        End Sub

        ''' <summary>Runs one request and returns the errors TWS reported meanwhile.</summary>
        Private Function Ask(ByVal request As Action) As List(Of String)
            ' The first call empties errors queued by earlier requests so they are not charged to
            ' this one; the second returns only those queued while request ran.
            TakeErrors()
            request()
            Return TakeErrors()
        End Function

        Private Function TakeErrors() As List(Of String)
            Dim l As New List(Of String), m As String = Nothing
            ' TryDequeue empties the queue one message at a time until it is empty, so the list
            ' may be empty when nothing was reported.
            While _Errors.TryDequeue(m)
                l.Add(m)
            End While
            Return l
        End Function

        Public Sub [error](ByVal id As Integer, ByVal errorCode As Integer, ByVal errorMsg As String) Implements IBApi.EWrapper.[error]
            ' An error on a ticker or book id only marks the subscription refused and never
            ' reaches Ask's queue; any other error is queued for the request being run.
            If _Tickers.ContainsKey(id) OrElse _Books.ContainsKey(id) Then _Refused(id) = True Else _Errors.Enqueue(errorMsg)
        End Sub

        Public Sub connectionClosed() Implements IBApi.EWrapper.connectionClosed
            Connection.IsConnected = False
        End Sub

        ''' <summary>The quote of a ticker asked for (StartickerDataRecord), built on its first tick.</summary>
        Private Function TickerQuote(ByVal id As Integer) As Quote
            Dim c As IBApi.Contract = Nothing
            If Not _Tickers.TryGetValue(id, c) Then Return Nothing
            ' GetOrAdd builds the quote from the contract on the first tick, and later ticks
            ' update that same quote. An id that was never recorded, or was forgotten, yields
            ' Nothing, and its ticks are dropped.
            Return _Quotes.GetOrAdd(id, Function(k) Broker.ToQuote(c))
        End Function

        ''' <summary>TWS tick types: 1 bid, 2 ask, 4 last, 6 high, 7 low, 9 close, 14 open. A streamed quote is raised on each price.</summary>
        Public Sub tickPrice(ByVal tickerId As Integer, ByVal field As Integer, ByVal price As Double, ByVal canAutoExecute As Integer) Implements IBApi.EWrapper.tickPrice
            Dim q = TickerQuote(tickerId)
            If q Is Nothing Then Return
            Dim p = CDec(price)
            Select Case field
                Case 1 : q.bid = p
                Case 2 : q.ask = p
                ' Only a last-trade tick stamps the time, with the local clock at arrival.
                Case 4 : q.lastTrade = p : q.DateTime = Now
                Case 6 : q.high = p
                Case 7 : q.low = p
                Case 9 : q.prevClose = p
                Case 14 : q.open = p
                ' Other tick types return here, so they neither change the quote nor raise an
                ' event.
                Case Else : Return
            End Select
            ' Each listed price tick raises an event only while the broker streams equity quotes;
            ' otherwise the quote is updated silently.
            If Broker.IsStreamingEquityQuotes Then RaiseEvent OnDataReceived(New Generics.StreamingObject(Of Quote)(q.Copy))
        End Sub

        ''' <summary>TWS size ticks: 0 bid size, 3 ask size, 8 volume.</summary>
        Public Sub tickSize(ByVal tickerId As Integer, ByVal field As Integer, ByVal size As Integer) Implements IBApi.EWrapper.tickSize
            Dim q = TickerQuote(tickerId)
            If q Is Nothing Then Return
            Select Case field
                Case 0 : q.bidSize = size
                Case 3 : q.askSize = size
                ' Sizes update the quote but never raise an event; they are seen with the next
                ' price tick or the snapshot end.
                Case 8 : q.volume = size
            End Select
        End Sub

        ''' <summary>A snapshot is complete: its quote is raised and the ticker forgotten.</summary>
        Public Sub tickSnapshotEnd(ByVal tickerId As Integer) Implements IBApi.EWrapper.tickSnapshotEnd
            Dim q As Quote = Nothing, c As IBApi.Contract = Nothing
            ' The ticker is dropped even when no quote was built, so later ticks on that id are
            ' ignored.
            _Tickers.TryRemove(tickerId, c)
            ' The quote is raised only if at least one tick created it.
            If _Quotes.TryRemove(tickerId, q) Then RaiseEvent OnDataReceived(q)
        End Sub

        ''' <summary>A bar of a history request; formatDate 1 dates read "yyyyMMdd" or "yyyyMMdd  HH:mm:ss".</summary>
        Public Sub historicalData(ByVal reqId As Integer, ByVal [date] As String, ByVal open As Double, ByVal high As Double, ByVal low As Double, ByVal close As Double, ByVal volume As Integer, ByVal count As Integer, ByVal WAP As Double, ByVal hasGaps As Boolean) Implements IBApi.EWrapper.historicalData
            Dim h As History = Nothing, d As DateTime
            If Not _History.TryGetValue(reqId, h) Then Return
            ' The date is trimmed and tried against each format in turn; a bar whose date matches
            ' none is dropped without error.
            If DateTime.TryParseExact([date].Trim, {"yyyyMMdd  HH:mm:ss", "yyyyMMdd HH:mm:ss", "yyyyMMdd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                h.Chain.Add(New HistoricalDataPoint(d, open, high, low, close, volume))
            End If
        End Sub

        Public Sub historicalDataEnd(ByVal reqId As Integer, ByVal start As String, ByVal [end] As String) Implements IBApi.EWrapper.historicalDataEnd
            Dim h As History = Nothing
            ' An id that has already timed out and been removed is ignored.
            If _History.TryGetValue(reqId, h) Then h.Ended.Set()
        End Sub

        ''' <summary>A position replaces the account's position of the same symbol (none when pos is 0).</summary>
        Public Sub position(ByVal account As String, ByVal contract As IBApi.Contract, ByVal pos As Double, ByVal avgCost As Double) Implements IBApi.EWrapper.position
            ' The quantity and cost are stored as positive numbers and the sign goes into
            ' longOrShort. Example: pos -200 at avgCost 12.5 gives qty 200, costBasis 2500 and
            ' Short.
            Dim p As New AccountPosition(Broker.ProviderID) With {.accountID = account, .Quote = Broker.ToQuote(contract), .qty = CDec(Math.Abs(pos)), .costBasis = CDec(Math.Abs(pos) * avgCost),
                                                              .longOrShort = If(pos < 0, AccountPosition.EnumLongShort.Short, AccountPosition.EnumLongShort.Long)}
            p.symbol = p.Quote.symbol
            Dim l = _AccountPositionStream.GetOrAdd(account, Function(k) New List(Of Generics.StreamingObject(Of AccountPosition)))
            ' The dictionary guards only its own map, so the per-account list is locked while it
            ' is replaced.
            SyncLock l
                l.RemoveAll(Function(x) CommonShared.StringEquals(x.Source.symbol, p.symbol))
                ' The old entry for the symbol is always removed, and a new one is added only when
                ' pos is not zero, so a closed position disappears.
                If pos <> 0 Then l.Add(New Generics.StreamingObject(Of AccountPosition)(p))
            End SyncLock
            HasPostionUpdates = True
        End Sub

        ''' <summary>Summary values (EnumAccountSummaryTags) gather per account until accountSummaryEnd.</summary>
        Public Sub accountSummary(ByVal reqId As Integer, ByVal account As String, ByVal tag As String, ByVal value As String, ByVal currency As String) Implements IBApi.EWrapper.accountSummary
            ' The balance is created before the value is parsed, so an account still gets a
            ' balance even when all its values fail to parse.
            Dim b = _Balances.GetOrAdd(account, Function(k) New AccountBalance(Broker.ProviderID) With {.accountID = k})
            Dim v As Decimal
            ' Parsing uses the invariant culture with NumberStyles.Any, so "1,234.50" reads as
            ' 1234.50 on any machine; an unparseable value is skipped.
            If Not Decimal.TryParse(value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v) Then Return
            Select Case tag
                Case NameOf(EnumAccountSummaryTags.NetLiquidation) : b.netAccountValue = v
                Case NameOf(EnumAccountSummaryTags.TotalCashValue) : b.cashBalance = v
                Case NameOf(EnumAccountSummaryTags.SettledCash) : b.netCash = v
                Case NameOf(EnumAccountSummaryTags.BuyingPower) : b.cashAvailableForInvestment = v
                Case NameOf(EnumAccountSummaryTags.EquityWithLoanValue) : b.marginEquity = v
                Case NameOf(EnumAccountSummaryTags.GrossPositionValue) : b.totalSecuritiesMktValue = v
                Case NameOf(EnumAccountSummaryTags.MaintMarginReq) : b.marginBalance = v
                Case NameOf(EnumAccountSummaryTags.AvailableFunds) : b.cashAvailableForWithdrawal = v
            End Select
        End Sub

        ''' <summary>Each account's gathered values are raised as one balance.</summary>
        Public Sub accountSummaryEnd(ByVal reqId As Integer) Implements IBApi.EWrapper.accountSummaryEnd
            Dim b As AccountBalance = Nothing
            ' Keys are copied first, and TryRemove means each balance is raised once and the next
            ' summary starts from empty. Every account gathered is raised, whatever reqId ended.
            For Each acct In _Balances.Keys.ToList
                If _Balances.TryRemove(acct, b) Then RaiseEvent OnDataReceived(New Generics.StreamingObject(Of AccountBalance)(b))
            Next
        End Sub

        ''' <summary>The status of an order placed here updates its order list.</summary>
        Public Sub orderStatus(ByVal orderId As Integer, ByVal status As String, ByVal filled As Double, ByVal remaining As Double, ByVal avgFillPrice As Double, ByVal permId As Integer, ByVal parentId As Integer, ByVal lastFillPrice As Double, ByVal clientId As Integer, ByVal whyHeld As String) Implements IBApi.EWrapper.orderStatus
            Dim o As OrderList = Nothing
            ' Statuses for orders not placed through PlaceOrder are ignored.
            If Not _Orders.TryGetValue(CStr(orderId), o) Then Return
            o.orderStatus = InteractiveBrokersProvider.ToOrderStatus(status)
            HasOrderListChanges = True
        End Sub

        ''' <summary>The accounts the login manages, comma-separated, each raised as an Account.</summary>
        Public Sub managedAccounts(ByVal accountsList As String) Implements IBApi.EWrapper.managedAccounts
            ' A Nothing list is treated as empty, and blank entries are skipped. Example: "A1,
            ' A2," raises two accounts, "A1" and "A2" after trimming.
            For Each acct In If(accountsList, "").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                RaiseEvent OnDataReceived(New Account(acct.Trim, Broker.ProviderID))
            Next
        End Sub
    End Class
End Namespace
