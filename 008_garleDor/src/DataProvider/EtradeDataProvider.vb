' Connects the application to a broker's OAuth-signed REST web service. It covers quotes, option
' chains and expiration dates, product lookup, account balances, positions and order lists, and
' placing and cancelling equity and option orders. Services_DoWork_Thread is the worker entry: it
' builds a signed POST through PlaceOrder or CancelOrder, or gets a signed GET URL from
' GetURLBasedOnSubServiceThread, then sends it with a synchronous helper and passes the response
' text on. ProcessXML turns a response's XML into model objects per service subtype, either inline
' or through ProcessXMLNode, which builds one object per child element. All OAuth credentials live
' in oauthClient, which the signing methods share with the asynchronous token flow that runs
' through webClient and ends in ProcessTokens.
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports SylaTro.Communications.ZalbeVia
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Auth
Imports garleDor.Data
Imports garleDor.Data.DataContainers
Imports garleDor.Market
Imports garleDor.OAuth
Imports garleDor.Provider
Imports System.Text
Imports System.Xml.Linq
Imports Microsoft.VisualBasic.CompilerServices


Namespace DataProvider
<Serializable()>
Public NotInheritable Class EtradeDataProvider


    Inherits BrokersInternalBase
    ''' <summary>
    ''' Base address that GetURLBasedOnSubServiceThread strips from the renew-token URL, so every
    ''' path it builds is relative; the order and market-data methods further down write the same
    ''' base out in full.
    ''' </summary>
    Private Const HOST As String = "https://etws.etrade.com/"
    ''' <summary>
    ''' Not serialized. Because every OAuth property reads and writes oauthClient, the consumer key and
    ''' tokens are not part of the serialized provider.
    ''' </summary>
    <NonSerialized> Private oauthClient As New OAuthSilverLight.Etrade_OAuthBase

    Sub New()
        SupportsEquityOptions = True
        DoesNotSupportEquityWeeklyOptions = True
        SupportsOrderRouting = True
        KeyName = "Etrade"
        ' Field initializers run before the constructor body, so oauthClient already exists when
        ' these two setters write the consumer key and secret into it.
        OAuth_Consumer_Key = "YOUR_CONSUMER_KEY"
        OAuth_Consumer_Secret = "YOUR_CONSUMER_SECRET"
        QuoteDJI = "$DJI"
        QuoteNASD = "$COMPX"
        QuoteSPX = "$SPX"
        SupportsDowSPNasdaqQuoteRequest = False
        Fees.Add(Broker.EnumCommssionBasedAssetClass.Equities, New BrokerCommissionStructure(7.99D, 7.99D, 0, 0, False))
        Fees.Add(Broker.EnumCommssionBasedAssetClass.Options, New BrokerCommissionStructure(0.75D, 0.75D, 7.99D, 7.99D, True))
    End Sub

    ''' <summary>
    ''' Carries the asynchronous token requests; WithEvents lets
    ''' WebClient_DataStringCompletedHandler receive its DataStringCompleted event. Like
    ''' oauthClient, it is left out of serialization.
    ''' </summary>
    <NonSerialized> Private WithEvents webClient As New HttpHelper

    ''' <summary>
    ''' Cancels the base class's pending work, then any in-flight asynchronous request on
    ''' webClient's inner client. The synchronous helper created inside Services_DoWork_Thread is a
    ''' local object and is not touched here.
    ''' </summary>
    Public Overrides Sub CancelPendingRequest()
        MyBase.CancelPendingRequest()
        webClient.InnerClient.CancelAsync()
    End Sub

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            ' A new AddinClassInfo is built on every read, so changes a caller makes to the
            ' returned object are not kept.
            Return New AddinClassInfo() With {.Title = "Etrade", .UniqueGUID = 1}
        End Get
    End Property


    Private _SupportedServicesMapping As List(Of ProviderServicesMap)
    Private oauth As New OAuthBase

    ''' <summary>
    ''' Builds the list once and caches it in _SupportedServicesMapping: the base mapping plus one
    ''' Authentication entry. That entry's rate limit comes from MinRequestTime(Token_Refresh),
    ''' which is 6,300,000 ms or 105 minutes, and the user cannot edit it.
    ''' </summary>
    Public Overrides Function GetSupportedServicesMapping() As List(Of ProviderServicesMap)
        If _SupportedServicesMapping Is Nothing Then
            _SupportedServicesMapping = MyBase.GetSupportedServicesMapping()
            Dim map As New ProviderServicesMap
            With map
                .Services.Add(New ProviderServicesMapDetail(ProviderBase.EnumProviderServices.Authentication, 1))
                .RateLimit = TimeSpan.FromMilliseconds(MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.Token_Refresh))
                .RateLimitIsEditable = False
            End With
            _SupportedServicesMapping.Add(map)
        End If
        Return _SupportedServicesMapping
    End Function

    Public Overrides ReadOnly Property Authentication As Provider.Security.AuthenticationInfo
        Get
            Return New Provider.Security.Authentication_OAuthV2 With {.AuthenticationMethod = Provider.Security.AuthenticationInfo.EnumAuthenticationMethod.OAuthVersion2}
        End Get
    End Property

    ''' <summary>
    ''' Minimum spacing in milliseconds between requests of a service type: 250 ms for market data,
    ''' which allows at most four per second; 105 minutes for token refresh; 500 ms for everything
    ''' else.
    ''' </summary>
    Protected Overrides Function MinRequestTime(t As DataProviderBaseExtension.EnumServicesTypes) As Integer
        Select Case t
            Case DataProviderBaseExtension.EnumServicesTypes.MarketDataServices
                Return 250
            Case DataProviderBaseExtension.EnumServicesTypes.Token_Refresh
                Return 6300000
            Case Else
                Return 500
        End Select
    End Function

    Friend Sub SetupAltProcessor()

    End Sub

    ''' <summary>
    ''' GET and POST shortcuts for the three-argument SignURL; GetURLBasedOnSubServiceThread chooses
    ''' between them with its PostBack flag.
    ''' </summary>
    Public Function SignPostURL(url As String) As String
        Return SignURL(url, "POST")
    End Function

    Public Function SignURL(url As String) As String
        Return SignURL(url, "GET")
    End Function

    ''' <summary>
    ''' The token and secret are taken from oauthClient, the same object the OAuth properties write to.
    ''' </summary>
    Public Function SignURL(url As String, HttpMethod As String) As String
        ' The returned URL carries the OAuth parameters in its query string.
        ' Services_DoWork_Thread later turns the text after the first '?' into the Authorization
        ' header, so that query must be the signed parameter list.
        Return oauthClient.GetDataResourceURL(url, OAuth_Consumer_Key, OAuth_Consumer_Secret, OAuth_Token, OAuth_Token_Secret, HttpMethod)
    End Function

    ''' <summary>
    ''' Turns a failed request into a DataRouter that keeps the subtype, router type and original
    ''' request object. Message goes where other routers pass their data, and HasErrors is set so
    ''' consumers can tell this router from a parsed result.
    ''' </summary>
    Friend Overrides Function ProcessXMLError(e As DataPoolManager.EnumServicesSubTypes, Message As String, dr As DataRouter) As Object
        Dim ret As New DataRouter(dr.ServicePath, Message, dr.DataRouterType, True)
        ret.OriginalRequestObject = dr.OriginalRequestObject
        ret.HasErrors = True
        Return ret
    End Function

    ''' <summary>
    ''' Parses the response text and dispatches on the service subtype. The balance, option chain,
    ''' position, order list, cancel and place cases build their result inline and return.
    ''' AccountList, option expiration dates, quotes and product lookup only choose a result list
    ''' and a root element name, then fall through to the loop at the end. Any other subtype returns
    ''' Nothing.
    ''' </summary>
    Friend Overrides Function ProcessXML(e As DataPoolManager.EnumServicesSubTypes, XmlString As String, dr As DataRouter) As Object
        Dim settings As XmlReaderSettings = New XmlReaderSettings()
        settings.IgnoreWhitespace = True
        ' Whitespace-only text nodes are dropped while reading, so the element walks below see
        ' only elements and real text. Malformed XML throws here, before any case runs.
        Dim xdoc As XDocument = XDocument.Load(XmlReader.Create(New IO.StringReader(XmlString), settings))
        ' Releases the raw text; only xdoc is read from here on.
        XmlString = Nothing

        Dim ret As Object = Nothing

        ' Default root name for the fall-through cases: AccountList, for example, gives
        ' AccountListResponse. Cases whose root element is named differently overwrite it.
        Dim XmlStr As String = e.ToString() & "Response"

        Dim AccountId As String

        Select Case e

            Case DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest
                ret = New List(Of AccountBalance)

                XmlStr = "AccountBalanceResponse"
                Dim a As New AccountBalance
                ' The balance's accountID is taken from the ACCTID request parameter, not from the
                ' response, so the router must carry that parameter.
                AccountId = dr.AdditionalParameters("ACCTID")
                ' Each child section, then the root itself, then the first margin dtBalance
                ' element are loaded into the same AccountBalance object, in that order.
                For Each e1 In xdoc.Element(XmlStr).Elements
                    a.LoadChildren(e1)
                Next
                a.LoadChildren(xdoc.Element(XmlStr))
                a.BrokerID = ProviderID
                ' A missing marginAccountBalance or dtBalance section simply skips the last load,
                ' and any error there is ignored; the balance still receives its accountID and is
                ' returned.
                Try
                    With xdoc.Element(XmlStr)
                        If .Element("marginAccountBalance") IsNot Nothing Then
                            If .Element("marginAccountBalance").Element("dtBalance") IsNot Nothing Then
                                With .Element("marginAccountBalance").Elements("dtBalance")
                                    If .Any Then a.LoadChildren(.First())
                                End With

                            End If
                        End If
                    End With
                Catch

                End Try

                a.accountID = AccountId
                ret.Add(a)
                Return ret
            Case DataPoolManager.EnumServicesSubTypes.AccountList
                ret = New List(Of Account)

            Case DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest
                ret = New List(Of OptionChainExpirationDate)
                XmlStr = "OptionExpireDateGetResponse"
            Case DataPoolManager.EnumServicesSubTypes.OptionChainRequest
                ret = New List(Of OptionChain)
                XmlStr = "OptionChainResponse"
                Dim oc As New OptionChain

                ' Only optionPairs children produce entries, one per pair. Expiration, strike and
                ' root symbol are read from the call leg, and each entry takes the DataOwnerKey of
                ' the original request. This case has no Try, so a pair without a call element or
                ' a missing child element throws out of ProcessXML.
                For Each e1 In xdoc.Element(XmlStr).Elements


                    If e1.Name = "optionPairs" Then
                        oc = New OptionChain
                        Dim p1 = e1.Element("call")
                        Dim e2 = p1.Element("expireDate")

                        oc.expirationDay = e2.Element("day").Value
                        oc.expirationYear = e2.Element("year").Value
                        oc.expirationMonth = e2.Element("month").Value

                        oc.strikePrice = p1.Element("strikePrice").Value
                        oc.symbol = p1.Element("rootSymbol").Value

                        oc.DataOwnerKey = dr.OriginalRequestObject.DataOwnerKey
                        ret.Add(oc)

                    End If

                Next

                Return ret

            ' Quotes use the generic loop at the end with root QuoteResponse;
            ' Quote_Pending_Approval is parsed the same way.
            Case DataPoolManager.EnumServicesSubTypes.Quote, DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval
                ret = New List(Of Quote)
                XmlStr = "QuoteResponse"
            Case DataPoolManager.EnumServicesSubTypes.ProductLookupRequest, DataPoolManager.EnumServicesSubTypes.ProductLookup
                ret = New List(Of ProductLookUp)
                XmlStr = "ProductLookupResponse"
            Case DataPoolManager.EnumServicesSubTypes.AccountPositionsRequest
                ret = New List(Of AccountPosition)
                XmlStr = "AccountPositionsResponse"
                Dim ap As New AccountPosition
                AccountId = dr.AdditionalParameters("ACCTID")


                Try
                    ' Each position child is parsed by ProcessXMLNode, and PricePaid is the
                    ' absolute cost per share. For example, a costBasis of 1500 on an option
                    ' position with qty 3 gives 1500 / (3 × 100) = 5, and on a stock position with
                    ' qty 30 gives 1500 / 30 = 50. Here accountID comes from the response's
                    ' accountId element. Any exception ends the loop and keeps the positions added
                    ' so far.
                    If xdoc.Element("AccountPositionsResponse").Element("AccountPositions") IsNot Nothing Then
                        Dim counter As Integer
                        For Each e1 In xdoc.Element("AccountPositionsResponse").Element("AccountPositions").Elements
                            ap = New AccountPosition()
                            counter += 1
                            ap = DirectCast(ProcessXMLNode(e1, e, dr.OriginalRequestObject), AccountPosition)

                            With ap
                                .PricePaid = Math.Abs(ap.costBasis / (ap.qty * If(ap.IsOption, 100, 1)))
                                .accountID = xdoc.Element("AccountPositionsResponse").Element("accountId").Value
                                .BrokerID = ProviderID
                            End With
                            ret.Add(ap)
                        Next


                    End If
                Catch ex As Exception

                End Try

                ' When nothing was parsed (no AccountPositions element, no children, or a failure
                ' on the first child), a placeholder marked for removal is returned instead. It
                ' carries the ACCTID value and the broker id, so the result still names the
                ' account.
                If CType(ret, List(Of AccountPosition)).Count = 0 Then
                    ap = New AccountPosition
                    With ap
                        .BrokerID = ProviderID
                        .accountID = AccountId
                        .MarkForRemoval()
                    End With
                    ret.Add(ap)
                End If

                Return ret

            Case DataPoolManager.EnumServicesSubTypes.OrderListRequest
                ret = New List(Of OrderList)
                AccountId = dr.AdditionalParameters("ACCTID")
                XmlStr = "GetOrderListResponse"
                Try
                    ' Produces one OrderList per leg of each order, loading the leg element, then
                    ' its order element, then the leg's symbolInfo, in that order. For example,
                    ' two orders with one and two legs give three entries. A missing
                    ' orderListResponse, or any error, stops parsing and returns what was added so
                    ' far.
                    If xdoc.Element("GetOrderListResponse").Element("orderListResponse").Element("orderDetails") IsNot Nothing Then

                        Dim ol As OrderList = New OrderList
                        For Each l In xdoc.Element("GetOrderListResponse").Element("orderListResponse").Element("orderDetails").Elements
                            For Each g In l.Element("order").Element("legDetails").Elements
                                ol = New OrderList()
                                With ol
                                    .LoadChildren(g)
                                    .LoadChildren(l.Element("order"))
                                    .LoadChildren(g.Element("symbolInfo"))
                                    .accountID = AccountId
                                    .BrokerID = ProviderID
                                End With
                                ret.Add(ol)
                            Next
                        Next
                    End If
                Catch ex As Exception
                End Try

                Return ret
            Case DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel

                ' Success is detected by this text fragment anywhere in the serialized response,
                ' which matches both Successful and successful. On success the result is a
                ' DataRouter holding the cancel response loaded into an OrderList whose status is
                ' forced to Cancelled; otherwise Nothing is returned.
                If xdoc.ToString.Contains("uccessful") Then
                    Dim ret1 As New DataRouter(dr.ServicePath, Nothing, dr.DataRouterType)
                    ret1.OriginalRequestObject = dr.OriginalRequestObject
                    Dim cancelled As New OrderList
                    With cancelled
                        .LoadChildren(xdoc.Element("CancelOrderResponse").Element("cancelResponse"))
                        .orderStatus = OrderBase.EnumOrderStatus.Cancelled
                        .BrokerID = ProviderID
                    End With
                    ret1.Data = cancelled

                    Return ret1
                End If
                Return Nothing
            Case DataPoolManager.EnumServicesSubTypes.Order_Que
                ' The router carries the result of the order's Copy rather than the request object
                ' itself, and the OrderList built below reads from that copy.
                Dim ret1 As New DataRouter(dr.ServicePath, Nothing, dr.DataRouterType)

                ret1.OriginalRequestObject = DirectCast(dr.OriginalRequestObject, Order).Copy

                ' Order data is attached only when the response text holds a msgCode of 1026 or
                ' 1027. For any other response the router is returned with the Nothing data it was
                ' constructed with.
                If xdoc.ToString.Contains("<msgCode>1027</msgCode>") OrElse xdoc.ToString.Contains("<msgCode>1026</msgCode>") Then
                    Dim myOrder As OrderList = New OrderList

                    Try
                        ' Loads from the first child of the root element. If that node is missing
                        ' or is not an element, the cast error is swallowed and myOrder keeps only
                        ' the values set below.
                        myOrder.LoadChildren(CType(CType(xdoc.FirstNode, XElement).FirstNode, XElement))
                    Catch
                    End Try


                    With myOrder
                        .BrokerID = ProviderID
                        ' The Quote and clientOrderId come from the request copy, which ties the
                        ' broker's reply to the client's order.
                        .Quote.CopyFrom(CType(ret1.OriginalRequestObject, OrderBase))
                        .clientOrderId = CType(ret1.OriginalRequestObject, OrderBase).clientOrderId
                    End With
                    ret1.Data = myOrder
                    ret1.HasErrors = False

                End If

                Return ret1
            Case Else
                Return Nothing
        End Select

        ' Generic path: one object per child of the chosen root. ProcessXMLNode returns Nothing
        ' for subtypes it has no case for, and that Nothing is added to the list as it is. A
        ' missing root element throws.
        For Each e1 In xdoc.Element(XmlStr).Elements
            ret.Add(ProcessXMLNode(e1, e, dr.OriginalRequestObject))
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Maps a quote to the symbol form used in quote requests. A live option becomes its underlier,
    ''' expiration year, month, day, option type and strike joined by colons; an expired option
    ''' becomes OPTIONEXP followed by its symbol; anything else keeps its symbol. Any exception
    ''' yields ERRORSYMBOL instead of propagating.
    ''' </summary>
    Private Function GetSymbolFromQuoteOptionOrEtc(q As Quote) As String
        Try



            If q.IsOption Then
                If Not q.OptionIsExpired Then
                    Return String.Format("{0}:{1}:{2}:{3}:{4}:{5}", q.optionUnderlier, q.expirationYear, q.expirationMonth, q.expirationDay, q.OptionType, q.strikePrice)
                Else
                    Return "OPTIONEXP" & q.symbol
                End If

            Else
                Return q.symbol
            End If
        Catch ex As Exception
            Return "ERRORSYMBOL"
        End Try
    End Function


    ''' <summary>
    ''' Builds the request URL for a DataRouter. The option chain and expiration-date subtypes
    ''' return early with URLs from MarketData and skip the signing at the end. Every other case
    ''' yields a path relative to HOST, signed for GET, or for POST in the Order_Que case. A subtype
    ''' without a case reaches signing with url still Nothing.
    ''' </summary>
    Public Overrides Function GetURLBasedOnSubServiceThread(dr As DataRouter) As String


        Select Case dr.ServicePath
            Case DataPoolManager.EnumServicesSubTypes.OptionChainRequest
                Dim oc1 As OptionChainBase = DirectCast(dr.Data, OptionChainBase)
                Dim f1 As String = (New MarketData(Me)).GetOptionChains(oc1.symbol, CStr(oc1.skipAdjusted), oc1.OptionType.ToString, CStr(oc1.expirationYear), CStr(oc1.expirationMonth))

                Return f1
            Case DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest
                Dim s As String = (New MarketData(Me)).GetOptionExpireDates(CType(dr.Data, OptionChainExpirationDateRequest))
                Return s
        End Select
        Dim url As String = Nothing
        Dim PostBack As Boolean = False

        Select Case dr.ServicePath
            Case DataPoolManager.EnumServicesSubTypes.Token_Refresh
                ' The renew URL arrives with HOST in front; removing it gives the same relative
                ' form the other cases use.
                url = GetRefreshTokenURL.Replace(HOST, "")
            Case DataPoolManager.EnumServicesSubTypes.Order_Que
                url = "order/rest/placeequityorder"
                PostBack = True
            Case DataPoolManager.EnumServicesSubTypes.AccountList
                url = "accounts/rest/accountlist"
            Case DataPoolManager.EnumServicesSubTypes.OrderListRequest
                ' dr.Data is formatted into the path as the account id, so an id of 123 gives
                ' order/rest/orderlist/123.
                url = String.Format("order/rest/orderlist/{0}", dr.Data)
            Case DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest
                url = String.Format("accounts/rest/accountbalance/{0}", dr.Data)
            Case DataPoolManager.EnumServicesSubTypes.AccountPositionsRequest
                url = String.Format("accounts/rest/accountpositions/{0}", dr.Data)
            Case DataPoolManager.EnumServicesSubTypes.Alerts
                url = "accounts/rest/alerts"
            Case DataPoolManager.EnumServicesSubTypes.Quote, DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval
                ' Builds one comma-separated quote path. Option-style symbols are rewritten
                ' through GetSymbolFromQuoteOptionOrEtc, and duplicates are then removed, so two
                ' quotes that map to the same symbol are requested once. For example, symbols A,
                ' B, A give market/rest/quote/A,B.
                Dim symbols As List(Of String) = CType(dr.Data, List(Of Quote)).Select(Function(q) q.symbol).ToList
                url = "market/rest/quote/" & String.Join(",", symbols.Select(Function(s As String)
                                                                                  If Quote.IsOptionSymbology(s) Then
                                                                                      Return GetSymbolFromQuoteOptionOrEtc(New Quote(s))
                                                                                  Else
                                                                                      Return s
                                                                                  End If
                                                                              End Function).Distinct.ToArray)
        End Select


        If PostBack Then
            url = SignPostURL(url)
        Else
            url = SignURL(url)
        End If

        Return url

    End Function

    ''' <summary>
    ''' Worker body for one request. e.Cancel starts as True and turns False only when a non-empty
    ''' response string arrives, so any failure, empty body or missing URL is reported as cancelled.
    ''' Order placement and cancellation are sent as signed POSTs built by PlaceOrder or
    ''' CancelOrder; everything else is a GET to the URL from GetURLBasedOnSubServiceThread.
    ''' </summary>
    Public Overrides Sub Services_DoWork_Thread(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim dr As DataRouter = e.Argument
        Dim t As DataPoolManager.EnumServicesSubTypes = dr.ServicePath
        e.Cancel = True

        Dim ret As String = Nothing
        Dim URL As String = Nothing


        Dim req As HttpHelperSync = New HttpHelperSync
        Try


            Dim headers As System.Net.WebHeaderCollection = New System.Net.WebHeaderCollection
            ' Every request carries the consumer key in a reqid header.
            headers.Item("reqid") = OAuth_Consumer_Key
            Select Case t
                Case DataPoolManager.EnumServicesSubTypes.Order_Que, DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel

                    ' Order requests are tagged Postback; all others are tagged CallBack below,
                    ' before their URL is built.
                    dr.DataRouterType = DataRouter.EnumDataRouterType.Postback

                    req.InnerHttpHelper.HostSource = Master.HostSource


                    Dim md As New MarketData(Me)
                    Select Case t
                        Case DataPoolManager.EnumServicesSubTypes.Order_Que
                            Dim dr1 As Order = DirectCast(dr.Data, Order)
                            ' When the order needs a current quote, its Quote is refreshed from
                            ' Master.DataManager before the order body is built, so the body uses
                            ' that quote.
                            If dr1.RequiresCurrentQuote Then
                                dr1.Quote.CopyFrom(Master.DataManager.GetQuoteOrAdd(dr1.Quote))
                            End If
                            ' PlaceOrder supplies the endpoint, the OAuth Authorization header and
                            ' the XML body; the body is posted and the call's Result is read right
                            ' away.
                            Dim opp = md.PlaceOrder(dr1)
                            headers(HttpRequestHeader.Authorization) = opp.authHeader
                            ret = req.UploadStringSync(New Uri(opp.URL), opp.Data, headers).Result
                            If ret.ToLower.Contains("not found") Then

                            End If
                        Case DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel
                            With DirectCast(dr.Data, OrderBase)
                                Dim opp = md.CancelOrder(DirectCast(dr.Data, OrderBase))
                                headers(HttpRequestHeader.Authorization) = opp.authHeader
                                ret = req.UploadStringSync(New Uri(opp.URL), opp.Data, headers).Result
                            End With
                    End Select
                Case Else

                    Try



                        dr.DataRouterType = DataRouter.EnumDataRouterType.CallBack

                        URL = GetURLBasedOnSubServiceThread(dr)
                        ' Comparing a String with Nothing treats an empty string the same way, so
                        ' an empty URL is never requested.
                        If URL <> Nothing Then
                            ' The signed URL's query is reused as the Authorization header by
                            ' turning each & into a comma. For example, a query of
                            ' oauth_consumer_key=k&oauth_token=t gives OAuth
                            ' oauth_consumer_key=k,oauth_token=t. A URL without '?' throws here,
                            ' the error is caught, and ret stays Nothing.
                            headers(HttpRequestHeader.Authorization) = "OAuth " & URL.Split("?"c)(1).Replace("&", ",")

                            Dim dcea = req.GetStringSyncUsingRequest(New Uri(URL), Nothing, headers)


                            If dcea IsNot Nothing Then

                                ret = dcea.Result

                            End If


                        End If
                    Catch ex As Exception

                    End Try

            End Select

            ' The request helper is disposed in the Finally below; only the string is used
            ' afterwards.

            Try
                ' The same String rule applies here: an empty response counts as no response.
                If ret <> Nothing Then
                    e.Cancel = False
                    Select Case dr.ServicePath
                        Case DataPoolManager.EnumServicesSubTypes.ChartsRequest
                            e.Result = New DataRouter(t, ProcessCommonChartData(t, ret, dr), dr.DataRouterType)


                        Case DataPoolManager.EnumServicesSubTypes.Token_Refresh

                            ' Token_Refresh reports a Boolean that is True only when the body
                            ' equals this exact message.
                            e.Result = New DataRouter(t, ret = "Access Token has been renewed", dr.DataRouterType)

                        Case Else

                            ' All other services go through ProcessBrokerResponse, which receives
                            ' the DoWork arguments along with the response text.
                            ProcessBrokerResponse(e, ret, dr, t)

                    End Select


                End If
            Catch ex As Exception
                ' A processing failure marks the work as cancelled even though a response arrived.
                e.Cancel = True
            End Try
        Catch ex As Exception

        Finally
            ' The synchronous helper is disposed on every path, including failures.
            req.Dispose()
        End Try

    End Sub

    Public Overrides Function GetAccessTokenURL(oauth_consumer_key As String, oauth_consumer_secret As String, oauth_request_token As String, oauth_token_secret As String, oauth_verifier As String) As String
        Return oauthClient.GetAccessTokenURL(oauth_consumer_key, oauth_consumer_secret, oauth_request_token, oauth_token_secret, oauth_verifier)
    End Function

    Public Overrides Function GetRequestTokenURL(oauth_consumer_key As String, oauth_consumer_secret As String) As String
        Return oauthClient.GetRequestTokenURL(oauth_consumer_key, oauth_consumer_secret)
    End Function

    ''' <summary>
    ''' Starts the access-token exchange with the consumer credentials, request token, secret and
    ''' verifier held in oauthClient. The phase passed as user state lets
    ''' WebClient_DataStringCompletedHandler route the reply to ProcessTokens.
    ''' </summary>
    Public Overrides Sub GetAccessTokenAsync()
        Dim url As String = GetAccessTokenURL(OAuth_Consumer_Key, OAuth_Consumer_Secret, OAuth_Token, OAuth_Token_Secret, OAuth_Verifier)
        webClient.DownloadStringAsync(New Uri(url), OAuthSilverLight.OAuthBase.EnumProcessPhase.RequestAccessToken)
    End Sub

    ''' <summary>
    ''' Same flow for renewal: the URL is built from the current token and secret, and the reply
    ''' also ends in ProcessTokens, which replaces them.
    ''' </summary>
    Public Sub GetRefreshTokenAsync()
        Dim url As String = GetRefreshTokenURL()
        webClient.DownloadStringAsync(New Uri(url), OAuthSilverLight.OAuthBase.EnumProcessPhase.RequestRefreshToken)
    End Sub

    Private Function GetRefreshTokenURL() As String
        Return oauthClient.GetRenewAccessTokenURL(OAuth_Token, OAuth_Token_Secret)

    End Function

    Public Overrides Function GetAccessTokenRedirectURL(oauth_consumer_key As String, request_token As String) As String
        Return oauthClient.GetAccessTokenRedirectURL(oauth_consumer_key, request_token)
    End Function

    Private Sub WebClient_DataStringCompletedHandler(sender As Object, e As DataCompletedEventArgs) Handles webClient.DataStringCompleted
        ' The phase comes back as the async user state; only access-token and refresh-token
        ' replies are passed on to ProcessTokens.
        Dim ct As OAuthSilverLight.OAuthBase.EnumProcessPhase = CType(CType(e, ComponentModel.AsyncCompletedEventArgs).UserState, OAuthSilverLight.OAuthBase.EnumProcessPhase)
        Select Case ct
            Case OAuthSilverLight.OAuthBase.EnumProcessPhase.RequestToken


            Case OAuthSilverLight.OAuthBase.EnumProcessPhase.RequestAccessToken, OAuthSilverLight.OAuthBase.EnumProcessPhase.RequestRefreshToken
                ProcessTokens(e.Result)

        End Select
    End Sub

    ''' <summary>
    ''' Parses a form-encoded token reply holding oauth_token and oauth_token_secret, and stores
    ''' both values in oauthClient through the properties. An empty reply, a reply without
    ''' oauth_token, or a missing key (the dictionary lookup throws) adds a Bad token request error.
    ''' NotifyProcessTokensComplete runs in every case, and success means Errors reports no errors.
    ''' </summary>
    Public Overrides Sub ProcessTokens(s As String)
        Try
            If s <> Nothing AndAlso s.Contains("oauth_token") Then
                Dim coll As Dictionary(Of String, String) = ParseQuerystring(s)
                OAuth_Token = coll("oauth_token")
                OAuth_Token_Secret = coll("oauth_token_secret")
                ' Set to 1 whatever the reply contains.
                Token_Expires_in = 1
            Else
                Errors.Add("Bad token request")
            End If
        Catch ex As Exception
            Errors.Add("Bad token request")

        End Try


        NotifyProcessTokensComplete(Not Errors.HasErrors)

    End Sub

    ''' <summary>
    ''' OAuth oauth_consumer_key value.  Required.
    ''' </summary>
    Public Overrides Property OAuth_Consumer_Key As String
        Get
            ' None of the five OAuth properties has its own backing field; they read and write
            ' oauthClient, so the signing calls and the token flow see the same values.
            Return oauthClient.oauth_consumer_key
        End Get
        Set(value As String)
            oauthClient.oauth_consumer_key = value
        End Set
    End Property
    ''' <summary>
    ''' OAuth oauth_consumer_secret value.  Required.
    ''' </summary>
    Public Overrides Property OAuth_Consumer_Secret As String
        Get
            Return oauthClient.oauth_consumer_secret
        End Get
        Set(value As String)
            oauthClient.oauth_consumer_secret = value
        End Set
    End Property
    ''' <summary>
    ''' OAuth oauth_token value.  Optional.
    ''' </summary>
    Public Overrides Property OAuth_Token As String

        Get
            Return oauthClient.oauth_token
        End Get
        Set(value As String)
            oauthClient.oauth_token = value
        End Set
    End Property
    ''' <summary>
    ''' OAuth oauth_token_secret value.  Optional.
    ''' </summary>
    Public Overrides Property OAuth_Token_Secret As String

        Get
            Return oauthClient.oauth_token_secret
        End Get
        Set(value As String)
            oauthClient.oauth_token_secret = value
        End Set
    End Property
    ''' <summary>
    ''' OAuth oauth_verifier value.  Required.
    ''' </summary>
    Public Overrides Property OAuth_Verifier As String

        Get
            Return oauthClient.oauth_verifier
        End Get
        Set(value As String)
            oauthClient.oauth_verifier = value
        End Set
    End Property


    ''' <summary>
    ''' Loads one element into the given target and returns it. Load errors are swallowed, so the
    ''' target may be only partly filled.
    ''' </summary>
    Private Function ProcessXMLNodeBase(e1 As XElement, e As DataPoolManager.EnumServicesSubTypes, target As BaseAbstract) As BaseAbstract
        Try
            target.LoadChildren(e1)
        Catch
        End Try
        Return target
    End Function

    ''' <summary>
    ''' Maps one response element to a model object according to the subtype. Expiration dates also
    ''' copy symbol, IsTempData and DataOwnerKey from the original request. Account objects are
    ''' created with ProviderID, and positions also load their productId section and finalize their
    ''' inner quote. Subtypes without a case return Nothing.
    ''' </summary>
    Private Function ProcessXMLNode(e1 As XElement, e As DataPoolManager.EnumServicesSubTypes, o_Orig As BaseAbstract) As Object
        Dim q1 As BaseAbstract
        Select Case e
            Case DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest
                Dim o = DirectCast(ProcessXMLNodeBase(e1, e, New OptionChainExpirationDate), OptionChainExpirationDate)
                Try
                    With DirectCast(o_Orig, OptionChainExpirationDateRequest)
                        o.symbol = .symbol
                        o.IsTempData = .IsTempData
                        o.DataOwnerKey = .DataOwnerKey
                    End With

                Catch
                End Try
                Return o

            Case DataPoolManager.EnumServicesSubTypes.ProductLookupRequest
                q1 = ProcessXMLNodeBase(e1, e, New ProductLookUp)
            Case DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest
                q1 = ProcessXMLNodeBase(e1, e, New AccountBalance(ProviderID))
            Case DataPoolManager.EnumServicesSubTypes.AccountList
                q1 = ProcessXMLNodeBase(e1, e, New Account("", ProviderID))
            Case DataPoolManager.EnumServicesSubTypes.AccountPositionsRequest
                Dim ap As AccountPosition = DirectCast(ProcessXMLNodeBase(e1, e, New AccountPosition(ProviderID)), AccountPosition)
                Try

                    ' Any error loading the productId section is swallowed, and the position keeps
                    ' what the first load gave it.
                    ap.LoadChildren(e1.Element("productId"))
                Catch
                End Try
                ap.InnerQuote.ApplyFinalSettings()
                q1 = ap
            Case DataPoolManager.EnumServicesSubTypes.Quote, DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval
                q1 = New Quote
                Try
                    ' A quote whose element reports Invalid Symbol is marked for removal and skips
                    ' its all section, but its product and dateTime sections are still loaded.
                    ' ApplyFinalSettings then runs for every quote, even after a load error.
                    q1.MarkedForRemoval = e1.ToString.Contains("<errorMessage>Invalid Symbol</errorMessage>")
                    With CType(q1, Quote)
                        If Not .MarkedForRemoval Then
                            .LoadChildren(e1.Element("all"))

                        End If
                        .LoadChildren(e1.Element("product"))
                        .Load(e1.Element("dateTime"))

                    End With
                Catch ex As Exception

                End Try


                CType(q1, Quote).ApplyFinalSettings()

            Case Else
                q1 = Nothing
        End Select



        Return q1
    End Function

    ''' <summary>
    ''' Cancel body: the account id and order number inside cancelOrderRequest; the action argument
    ''' does not change the output.
    ''' </summary>
    Private Function buildCancelOrderRequest(action As String, order As OrderBase) As String
        Dim sb As New Text.StringBuilder
        With sb
            .Append("<cancelOrder xmlns='http://order.etws.etrade.com'>")
            .Append("<cancelOrderRequest>")

            .Append("<accountId>" & order.accountID & "</accountId>")
            .Append("<orderNum>" & order.orderId & "</orderNum>")

            .Append("</cancelOrderRequest>")
            .Append("</cancelOrder>")

        End With
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Signs a POST to the given URL with the consumer key and secret plus the current token and
    ''' secret, using a fresh timestamp and nonce. It returns the URL together with an OAuth
    ''' Authorization header in which the signature is URL-encoded and realm is empty; the caller
    ''' fills in Data.
    ''' </summary>
    Private Function GetOrderHeader(URL As String) As OrderProcessParameters
        Dim uri As New Uri(URL)
        Dim timestamp As String = OAuthBase.GenerateTimeStamp()
        Dim nonce As String = OAuthBase.GenerateNonce()
        Dim sigstring As String = Nothing
        Dim signature As String = Nothing
        Dim ist As OAuthBase.SignatureTypes = Nothing
        Dim normalizeUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing
        Dim sig1 = oauth.GenerateSignature(uri, OAuth_Consumer_Key, OAuth_Consumer_Secret, OAuth_Token, OAuth_Token_Secret, "POST", timestamp, nonce, ist, normalizeUrl, normalizedRequestParameters)


        ' The nonce and timestamp placed in the header must be the ones that were signed above;
        ' generating new ones would make the signature fail to match the request.
        Dim authHeader As String = "OAuth realm=,oauth_signature=" & OAuthBase.UrlEncode(sig1) &
                    ",oauth_nonce=" & nonce &
                    ",oauth_timestamp=" & timestamp &
                    ",oauth_version=1.0" &
                    ",oauth_signature_method=HMAC-SHA1" &
                    ",oauth_token=" & OAuth_Token &
                    ",oauth_consumer_key=" & OAuth_Consumer_Key

        Dim op As New OrderProcessParameters
        With op
            .URL = uri.AbsoluteUri
            .authHeader = authHeader

        End With

        Return op

    End Function

    ''' <summary>
    ''' The order's last-moment rules are applied first, so the body reflects them; options and
    ''' equities then go to separate endpoints with separate body formats.
    ''' </summary>
    Friend Overrides Function PlaceOrder(o As Order) As OrderProcessParameters
        o.ApplyRulesJustBeforeOrderPlacement()
        If o.Quote.IsOption Then
            Return OptionOrder(o)
        Else
            Return EquityOrder(o)

        End If

    End Function

    Private Function OptionOrder(o As Order) As OrderProcessParameters
        Dim URL As String
        ' Modified orders use the change endpoint, and the body builder then adds orderNum.
        If o.IsModifiedOrder Then
            URL = "https://etws.etrade.com/order/rest/placechangeoptionorder"
        Else
            URL = "https://etws.etrade.com/order/rest/placeoptionorder"
        End If

        Dim op As OrderProcessParameters = GetOrderHeader(URL)
        op.Data = buildOptionOrderRequest("place", o)

        Return op

    End Function
    Private Function EquityOrder(o As Order) As OrderProcessParameters
        Dim URL As String
        If o.IsModifiedOrder Then
            URL = "https://etws.etrade.com/order/rest/placechangeequityorder"
        Else
            URL = "https://etws.etrade.com/order/rest/placeequityorder"
        End If

        Dim op As OrderProcessParameters = GetOrderHeader(URL)
        op.Data = buildEquityOrderRequest("place", o)

        Return op

    End Function

    Friend Overrides Function CancelOrder(o As OrderBase) As OrderProcessParameters
        Dim URL As String
        URL = "https://etws.etrade.com/order/rest/cancelorder"

        Dim op As OrderProcessParameters = GetOrderHeader(URL)
        op.Data = buildCancelOrderRequest("Cancel", o)

        Return op


    End Function



    ''' <summary>
    ''' Builds the option order XML. A modified order is wrapped in placeChangeOptionOrder and
    ''' changeOptionOrderRequest and includes orderNum. Otherwise the outer element depends on
    ''' action, and an action that is neither preview nor place leaves the outer element out. Like
    ''' without wildcard characters compares the whole string.
    ''' </summary>
    Private Function buildOptionOrderRequest(action As String, order As Order) As String
        Dim sb As New Text.StringBuilder
        With sb
            If order.IsModifiedOrder Then
                .Append("<placeChangeOptionOrder xmlns=""http://order.etws.etrade.com"">")
                .Append("<changeOptionOrderRequest>")
            Else
                If action Like "preview" Then
                    .Append("<PreviewOptionOrder xmlns=""http://order.etws.etrade.com"">")
                ElseIf action Like "place" Then
                    .Append("<PlaceOptionOrder xmlns=""http://order.etws.etrade.com"">")
                End If

                .Append("<OptionOrderRequest>")

            End If

            .Append("<accountId>" & order.accountID & "</accountId>")
            If order.IsModifiedOrder Then
                .Append("<orderNum>" & order.orderId & "</orderNum>")

            End If

            ' A zero limit price, stop price or reserve quantity produces an empty element rather
            ' than 0.
            .Append(GetValueOrEmptystring("limitPrice", order.limitPrice))
            .Append(GetValueOrEmptystring("stopPrice", order.stopPrice))

            .Append("<allOrNone>" & order.allOrNone.ToString & "</allOrNone>")
            .Append("<quantity>" & order.orderedQuantity & "</quantity>")
            .Append("<reserveOrder>" & order.reserveOrder.ToString & "</reserveOrder>")
            .Append(GetValueOrEmptystring("reserveQuantity", order.reserveQuantity))
            .Append("<symbolInfo>")
            ' The option is described by its underlier, its upper-cased call/put string, its
            ' strike and its expiration parts, not by its own symbol.
            .Append("<symbol>" & order.Quote.optionUnderlier & "</symbol>")
            .Append("<callOrPut>" & OptionChainBase.ChainTypeToString(order.Quote.OptionType).ToUpper & "</callOrPut>")
            .Append("<strikePrice>" & order.Quote.strikePrice & "</strikePrice>")
            .Append("<expirationYear>" & order.Quote.expirationYear & "</expirationYear>")
            .Append("<expirationMonth>" & order.Quote.expirationMonth & "</expirationMonth>")
            .Append("<expirationDay>" & order.Quote.expirationDay & "</expirationDay>")


            .Append("</symbolInfo>")
            .Append("<orderAction>" & order.orderAction.ToString & "</orderAction>")
            .Append("<priceType>" & order.priceType.ToString & "</priceType>")
            .Append("<routingDestination>" & order.routingDestination.ToString & "</routingDestination>")
            .Append("<marketSession>" & order.marketSession.ToString & "</marketSession>")
            .Append("<orderTerm>" & order.orderTerm.ToString & "</orderTerm>")
            .Append("<clientOrderId>" & order.clientOrderId & "</clientOrderId>")


            If order.IsModifiedOrder Then
                .Append("</changeOptionOrderRequest>")
                .Append("</placeChangeOptionOrder>")
            Else
                .Append("</OptionOrderRequest>")
                If action Like "preview" Then
                    .Append("</PreviewOptionOrder>")
                ElseIf action Like "place" Then
                    .Append("</PlaceOptionOrder>")
                End If

            End If

        End With
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Same structure as the option builder, but with a single symbol element in place of
    ''' symbolInfo.
    ''' </summary>
    Private Function buildEquityOrderRequest(action As String, order As Order) As String
        Dim sb As New Text.StringBuilder
        With sb
            If order.IsModifiedOrder Then
                .Append("<placeChangeEquityOrder xmlns=""http://order.etws.etrade.com"">")
                .Append("<changeEquityOrderRequest>")
            Else
                If action Like "preview" Then
                    .Append("<PreviewEquityOrder xmlns=""http://order.etws.etrade.com"">")
                ElseIf action Like "place" Then
                    .Append("<PlaceEquityOrder xmlns=""http://order.etws.etrade.com"">")
                End If

                .Append("<EquityOrderRequest>")

            End If

            .Append("<accountId>" & order.accountID & "</accountId>")
            If order.IsModifiedOrder Then
                .Append("<orderNum>" & order.orderId & "</orderNum>")

            End If

            .Append(GetValueOrEmptystring("limitPrice", order.limitPrice))
            .Append(GetValueOrEmptystring("stopPrice", order.stopPrice))

            .Append("<allOrNone>" & order.allOrNone.ToString & "</allOrNone>")
            .Append("<quantity>" & order.orderedQuantity & "</quantity>")
            .Append("<reserveOrder>" & order.reserveOrder.ToString & "</reserveOrder>")
            .Append(GetValueOrEmptystring("reserveQuantity", order.reserveQuantity))
            .Append("<symbol>" & order.symbol & "</symbol>")

            .Append("<orderAction>" & order.orderAction.ToString & "</orderAction>")
            .Append("<priceType>" & order.priceType.ToString & "</priceType>")
            .Append("<routingDestination>" & order.routingDestination.ToString & "</routingDestination>")
            .Append("<marketSession>" & order.marketSession.ToString & "</marketSession>")
            .Append("<orderTerm>" & order.orderTerm.ToString & "</orderTerm>")
            .Append("<clientOrderId>" & order.clientOrderId & "</clientOrderId>")


            If order.IsModifiedOrder Then
                .Append("</changeEquityOrderRequest>")
                .Append("</placeChangeEquityOrder>")
            Else
                .Append("</EquityOrderRequest>")
                If action Like "preview" Then
                    .Append("</PreviewEquityOrder>")
                ElseIf action Like "place" Then
                    .Append("</PlaceEquityOrder>")
                End If

            End If

        End With
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Uses the stored access token and secret.
    ''' </summary>
    Friend Overrides Function ProductLookup(company As String, type As String) As String


        Return ProductLookup(OAuth_Token, OAuth_Token_Secret, company, type)
    End Function

    ''' <summary>
    ''' Builds a signed GET URL for product lookup. company is required and URL-encoded, and type
    ''' must be exactly EQ, ETF, MF or INDX, or an ArgumentException is thrown. The signature covers
    ''' the base query, and the OAuth parameters are appended afterwards: company abc with type EQ
    ''' gives company=abc&amp;type=EQ followed by the oauth_ parameters.
    ''' </summary>
    Friend Overrides Function ProductLookup(oauth_access_token As String, oauth_access_secret As String, company As String, type As String) As String

        Dim resource_url As String = "https://etws.etrade.com/market/rest/productlookup"

        Dim timestamp As String = OAuthBase.GenerateTimeStamp()
        Dim nonce As String = OAuthBase.GenerateNonce()
        Dim sigstring As String = Nothing
        Dim signature As String = Nothing
        Dim ist As OAuthBase.SignatureTypes = Nothing
        Dim normalizeUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing

        If String.IsNullOrEmpty(company) Then
            Throw New ArgumentNullException("company cannot be empty")
        Else
            resource_url &= "?company=" & OAuthBase.UrlEncode(company)
        End If

        If String.IsNullOrEmpty(type) Then
            Throw New ArgumentNullException("type cannot be empty")
        ElseIf type Like "EQ" Then
            resource_url &= "&type=EQ"
        ElseIf type Like "ETF" Then
            resource_url &= "&type=ETF"
        ElseIf type Like "MF" Then
            resource_url &= "&type=MF"
        ElseIf type Like "INDX" Then
            resource_url &= "&type=INDX"
        Else
            Throw New ArgumentException("type must be either EQ or ETF or MF or INDX")
        End If

        Dim uri As New Uri(resource_url)

        sigstring = oauth.GenerateSignature(
                            uri,
                            OAuth_Consumer_Key,
                            OAuth_Consumer_Secret,
                            oauth_access_token,
                            oauth_access_secret,
                            "GET",
                            timestamp,
                            nonce,
                            ist,
                            normalizeUrl,
                            normalizedRequestParameters)


        Dim resourceurl As String = uri.ToString

        ' company always starts a query, so the & branch is the one taken here.
        If resourceurl.Contains("?") Then
            resourceurl &= "&oauth_consumer_key=" & OAuth_Consumer_Key
        Else
            resourceurl &= "?oauth_consumer_key=" & OAuth_Consumer_Key
        End If

        resourceurl &= "&oauth_token=" & oauth_access_token &
                    "&oauth_timestamp=" & timestamp &
                    "&oauth_nonce=" & nonce &
                    "&oauth_version=1.0" &
                    "&oauth_signature_method=HMAC-SHA1" &
                    "&oauth_signature=" & OAuthBase.UrlEncode(sigstring)

        Return resourceurl

    End Function


    ''' <summary>
    ''' Uses the stored access token and secret.
    ''' </summary>
    Friend Overrides Function GetOptionChains(underlyingSymbol As String, skipAdjusted As String, chainType As String, expirationYear As String, expirationMonth As String) As String


        Return GetOptionChains(OAuth_Token, OAuth_Token_Secret, underlyingSymbol, skipAdjusted, chainType, expirationYear, expirationMonth)


    End Function


    ''' <summary>
    ''' Builds a signed GET URL for option chains, with query order underlier, chainType,
    ''' skipAdjusted, expirationMonth, expirationYear. chainType must match CALL, PUT or CALLPUT
    ''' exactly. skipAdjusted is upper-cased before comparing, so true and False are both accepted.
    ''' An empty argument throws before any signing.
    ''' </summary>
    Friend Overrides Function GetOptionChains(oauth_access_token As String, oauth_access_secret As String, underlyingSymbol As String, skipAdjusted As String, chainType As String, expirationYear As String, expirationMonth As String) As String

        Dim resource_url As String = "https://etws.etrade.com/market/rest/optionchains"

        Dim timestamp As String = OAuthBase.GenerateTimeStamp()
        Dim nonce As String = OAuthBase.GenerateNonce()
        Dim sigstring As String = Nothing
        Dim signature As String = Nothing
        Dim ist As OAuthBase.SignatureTypes = Nothing
        Dim normalizeUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing

        If String.IsNullOrEmpty(underlyingSymbol) Then
            Throw New ArgumentNullException("underlyingSymbol cannot be empty")
        Else
            resource_url &= "?underlier=" & underlyingSymbol
        End If

        If String.IsNullOrEmpty(chainType) Then
            Throw New ArgumentNullException("chainType cannot be empty")
        ElseIf chainType Like "CALL" Then
            resource_url &= "&chainType=CALL"
        ElseIf chainType Like "PUT" Then
            resource_url &= "&chainType=PUT"
        ElseIf chainType Like "CALLPUT" Then
            resource_url &= "&chainType=CALLPUT"
        Else
            Throw New ArgumentException("chainType must be either CALL or PUT or CALLPUT")
        End If

        If String.IsNullOrEmpty(skipAdjusted) Then
            Throw New ArgumentNullException("skipAdjusted cannot be empty")
        ElseIf skipAdjusted.ToUpper Like "TRUE" Then
            resource_url &= "&skipAdjusted=TRUE"
        ElseIf skipAdjusted.ToUpper Like "FALSE" Then
            resource_url &= "&skipAdjusted=FALSE"
        Else
            Throw New ArgumentException("chainType must be either TRUE or FALSE")
        End If

        If String.IsNullOrEmpty(expirationMonth) Then
            Throw New ArgumentNullException("expirationMonth cannot be empty")
        Else
            resource_url &= "&expirationMonth=" & expirationMonth
        End If

        If String.IsNullOrEmpty(expirationYear) Then
            Throw New ArgumentNullException("expirationYear cannot be empty")
        Else
            resource_url &= "&expirationYear=" & expirationYear
        End If

        Dim uri As New Uri(resource_url)

        sigstring = oauth.GenerateSignature(
                        uri,
                        OAuth_Consumer_Key,
                        OAuth_Consumer_Secret,
                        oauth_access_token,
                        oauth_access_secret,
                        "GET",
                        timestamp,
                        nonce,
                        ist,
                        normalizeUrl,
                        normalizedRequestParameters)


        Dim resourceurl As String = uri.ToString

        If resourceurl.Contains("?") Then
            resourceurl &= "&oauth_consumer_key=" & OAuth_Consumer_Key
        Else
            resourceurl &= "?oauth_consumer_key=" & OAuth_Consumer_Key
        End If

        resourceurl &= "&oauth_token=" & oauth_access_token &
                    "&oauth_timestamp=" & timestamp &
                    "&oauth_nonce=" & nonce &
                    "&oauth_version=1.0" &
                    "&oauth_signature_method=HMAC-SHA1" &
                    "&oauth_signature=" & OAuthBase.UrlEncode(sigstring)

        Return resourceurl

    End Function

    ''' <summary>
    ''' Uses the stored access token and secret.
    ''' </summary>
    Friend Overrides Function GetOptionExpireDates(underlyingSymbol As String) As String

        Return GetOptionExpireDates(OAuth_Token, OAuth_Token_Secret, underlyingSymbol)
    End Function

    ''' <summary>
    ''' Same signing pattern as the other market-data URLs, with a single required underlier
    ''' parameter that is appended without encoding.
    ''' </summary>
    Friend Overrides Function GetOptionExpireDates(oauth_access_token As String, oauth_access_secret As String, underlyingSymbol As String) As String

        Dim resource_url As String = "https://etws.etrade.com/market/rest/optionexpiredate"


        Dim timestamp As String = OAuthBase.GenerateTimeStamp()
        Dim nonce As String = OAuthBase.GenerateNonce()
        Dim sigstring As String = Nothing
        Dim signature As String = Nothing
        Dim ist As OAuthBase.SignatureTypes = Nothing
        Dim normalizeUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing

        If Not String.IsNullOrEmpty(underlyingSymbol) Then
            resource_url &= "?underlier=" & underlyingSymbol
        Else
            Throw New ArgumentNullException("underlier should not be empty")
        End If

        Dim uri As New Uri(resource_url)

        sigstring = oauth.GenerateSignature(
                        uri,
                        OAuth_Consumer_Key,
                        OAuth_Consumer_Secret,
                        oauth_access_token,
                        oauth_access_secret,
                        "GET",
                        timestamp,
                        nonce,
                        ist,
                        normalizeUrl,
                        normalizedRequestParameters)


        Dim resourceurl As String = uri.ToString

        If resourceurl.Contains("?") Then
            resourceurl &= "&oauth_consumer_key=" & OAuth_Consumer_Key
        Else
            resourceurl &= "?oauth_consumer_key=" & OAuth_Consumer_Key
        End If

        resourceurl &= "&oauth_token=" & oauth_access_token &
                    "&oauth_timestamp=" & timestamp &
                    "&oauth_nonce=" & nonce &
                    "&oauth_version=1.0" &
                    "&oauth_signature_method=HMAC-SHA1" &
                    "&oauth_signature=" & OAuthBase.UrlEncode(sigstring)

        Return resourceurl

    End Function

    ''' <summary>
    ''' A limitPrice of 0 gives &lt;limitPrice&gt;&lt;/limitPrice&gt;, and 12.5 gives
    ''' &lt;limitPrice&gt;12.5&lt;/limitPrice&gt;; any value exactly zero is treated as not set.
    ''' </summary>
    Private Function GetValueOrEmptystring(tagName As String, value As Single) As String
        Return String.Format("<{0}>{1}</{0}>", tagName, If(value = 0, "", value))
    End Function
End Class
End Namespace
