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

        Public Event OnDataReceived(ByVal n As SuperBaseAbstract)

        Public Property Connection As New IBConnectivityInfo
        Public Property Broker As InteractiveBrokersProvider
        Public ReadOnly clientSocket As IBApi.EClientSocket

        Public Property HasOrderListChanges As Boolean
        Public Property HasPostionUpdates As Boolean
        ''' <summary>Positions by account as TWS streams them.</summary>
        Public ReadOnly _AccountPositionStream As New Concurrent.ConcurrentDictionary(Of String, List(Of Generics.StreamingObject(Of AccountPosition)))

        Private ReadOnly _Tickers As New Concurrent.ConcurrentDictionary(Of Integer, IBApi.Contract)
        Private ReadOnly _Books As New Concurrent.ConcurrentDictionary(Of Integer, IBApi.Contract)
        Private ReadOnly _Orders As New Concurrent.ConcurrentDictionary(Of String, OrderList)
        Private ReadOnly _Errors As New Concurrent.ConcurrentQueue(Of String)
        Private _NextOrderID As Integer

        Public Sub New()
            clientSocket = New IBApi.EClientSocket(Me)
        End Sub

        ''' <summary>Connects to Connection's host, port and client id; what TWS reports comes back as errors.</summary>
        Public Function Connect() As Response.BasicResponse
            Dim r As New Response.BasicResponse
            Ask(Sub() clientSocket.eConnect(Connection.Host, Connection.Port, Connection.Client_ID)).ForEach(Sub(m) r.AddError(m))
            Connection.IsConnected = clientSocket.IsConnected
            Return r
        End Function

        Public Function GetNextOrderID() As String
            Return CStr(Threading.Interlocked.Increment(_NextOrderID))
        End Function

        Public Function PlaceOrder(ByVal e As Order) As OrderList
            Dim id = GetNextOrderID()
            Dim o = InteractiveBrokersProvider.ToOrder(e)
            o.OrderId = CInt(id)
            Dim c = Broker.ToContract(e.Quote)
            Dim errors = Ask(Sub() clientSocket.placeOrder(o.OrderId, c, o))
            Dim res = Broker.ToOrderList(o, c, New IBApi.OrderState With {.Status = InteractiveBrokersProvider.EnumIBOrderStatus.PendingSubmit.ToString})
            errors.ForEach(Sub(m) res.Errors.Add(m))
            If Not res.Errors.Any Then _Orders(id) = res : HasOrderListChanges = True
            Return res
        End Function

        Public Function PlaceOrderCancel(ByVal e As OrderList) As OrderList
            Dim id As Integer
            If Not Integer.TryParse(e.orderId, id) Then
                e.Errors.Add("Not an order of TWS: " & e.orderId)
                Return e
            End If
            Ask(Sub() clientSocket.cancelOrder(id)).ForEach(Sub(m) e.Errors.Add(m))
            Return e
        End Function

        ''' <summary>Asks for the open orders and returns those known so far.</summary>
        Public Function RequestOrderList(ByVal e As String) As ProviderDataResponse(Of IEnumerable(Of OrderList))
            HasOrderListChanges = False
            Dim errors = Ask(Sub() clientSocket.reqAllOpenOrders())
            Dim l As IEnumerable(Of OrderList) = _Orders.Values.Where(Function(o) e = Nothing OrElse o.accountID = e).ToList
            Return New ProviderDataResponse(Of IEnumerable(Of OrderList))(l, If(errors.Any, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed, ProviderDataResponseStatus.EnumResponseStatus.Request_Success), String.Join(" ", errors))
        End Function

        Public Function RequestChartData(ByVal fr As HistQuoteDataBaseRequest) As Threading.Tasks.Task(Of ProviderDataResponse(Of HistoricalDataPointChain))
            Return Threading.Tasks.Task.Run(
                Function()
                    Dim id = CInt(GetNextOrderID())
                    Dim errors = Ask(Sub() clientSocket.reqHistoricalData(id, Broker.ToContract(fr.Quote), fr.EndTime.ToString("yyyyMMdd HH:mm:ss"), Broker.ToHistoryDuration(fr), Broker.ToHistoryBarSize(fr.Interval), "TRADES", 1, 1, New List(Of IBApi.TagValue)))
                    Return New ProviderDataResponse(Of HistoricalDataPointChain)(Nothing, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed, String.Join(" ", errors))
                End Function)
        End Function

        Public Sub StartickerDataRecord(ByVal id As Integer, ByVal c As IBApi.Contract)
            _Tickers(id) = c
        End Sub

        Public Sub StarLOBDataRecord(ByVal id As Integer, ByVal c As IBApi.Contract, ByVal depth As Integer)
            _Books(id) = c
            clientSocket.reqMarketDepth(id, c, depth, New List(Of IBApi.TagValue))
        End Sub

        Public Function IsSubscribed(ByVal q As Quote, ByVal id As Integer) As Boolean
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
            For Each id In d.Keys.Where(Function(k) _Refused.ContainsKey(k)).ToList
                d.TryRemove(id, c)
            Next
        End Sub

        ''' <summary>Runs one request and returns the errors TWS reported meanwhile.</summary>
        Private Function Ask(ByVal request As Action) As List(Of String)
            TakeErrors()
            request()
            Return TakeErrors()
        End Function

        Private Function TakeErrors() As List(Of String)
            Dim l As New List(Of String), m As String = Nothing
            While _Errors.TryDequeue(m)
                l.Add(m)
            End While
            Return l
        End Function

        Public Sub [error](ByVal id As Integer, ByVal errorCode As Integer, ByVal errorMsg As String) Implements IBApi.EWrapper.[error]
            If _Tickers.ContainsKey(id) OrElse _Books.ContainsKey(id) Then _Refused(id) = True Else _Errors.Enqueue(errorMsg)
        End Sub

        Public Sub connectionClosed() Implements IBApi.EWrapper.connectionClosed
            Connection.IsConnected = False
        End Sub
    End Class
End Namespace
