Imports garleDor.Builders
Imports garleDor.Provider
Imports System.ComponentModel
Imports garleDor.SDL
Imports garleDor.OAuth
Imports garleDor.Core
Imports garleDor.Generics
Imports garleDor.Data.DataContainers
Imports SylaTro.Communications.ZalbeVia
Imports System.Collections.Concurrent
Imports garleDor.Market
Imports garleDor.Tools
Imports garleDor.FIX
Imports System.Text
Imports System.Xml
Imports garleDor.Abstracts
Imports garleDor.Provider.Security
Imports garleDor.Data.DataContainers.DataPoolManager
Imports garleDor.Addin

Namespace DataProvider
''' <summary>
''' The class is marked Serializable, while webClient below is marked NonSerialized, so the HTTP
''' helper is left out of any serialized state.
''' </summary>
<Serializable()>
Public NotInheritable Class TradierDataProvider
    Inherits BrokersInternalBase
    Const HOST As String = "_"
    ''' <summary>
    ''' Cache for GetSupportedServicesMapping; it stays Nothing until the first call, which builds
    ''' the list once and returns that same list on later calls.
    ''' </summary>
    Private _SupportedServicesMapping As List(Of ProviderServicesMap)

    ''' <summary>
    ''' Sets the provider's capability flags, host, key name, refresh interval and fee table before
    ''' any request is made. IsTestMode is assigned before ByPassGetTokenProcess because the latter
    ''' copies it, so the token process is not bypassed here.
    ''' </summary>
    Public Sub New()
        webClient = New HttpHelper
        RequiresSecureOAuthAccessTokenURL = True
        APIHost = "https://api.tradier.com"
        SupportsOptionsAdvancedOrders = True

        SupportsEquityOptions = True 'define when the broker supports equity options

        IsTestMode = False
        ByPassGetTokenProcess = IsTestMode

        KeyName = "Tradier"
        SkipsFirstAuthorizationProcess = True

        OAuth_Consumer_Key = "YOUR_TRADIER_CLIENT_ID"
        OAuth_Consumer_Secret = "YOUR_TRADIER_CLIENT_SECRET"

        RequiresRefreshInterval = True
        ' TimeSpan(hours, minutes, seconds), so this is a four-minute refresh interval.
        RefreshInterval = New TimeSpan(0, 4, 0)

        SupportsDowSPNasdaqQuoteRequest = False

        Fees.Add(Broker.EnumCommssionBasedAssetClass.us_equities, New BrokerCommissionStructure(3.49, 3.49, 0, 0, False)) 'minimum $3.49, to be displayed on the commision screen, dont treat this as max, this is the minimum
        Fees.Add(Broker.EnumCommssionBasedAssetClass.us_options, New BrokerCommissionStructure(0.35, 0.35, 0, 0, True)) ' $0.35 for options
    End Sub

    ''' <summary>
    ''' Streaming session id filled by CreateStreamingSession; Nothing means no session exists, and
    ''' RequestStreamingEquityQuotes tries to create one when it finds Nothing.
    ''' </summary>
    Private _RealTimeSessionID As String
    Private Property RealTimeSessionID As String
        Get
            Return _RealTimeSessionID
        End Get
        Set(value As String)
            _RealTimeSessionID = value
        End Set
    End Property
    ''' <summary>
    ''' Stream address read from the session reply in CreateStreamingSession;
    ''' RequestStreamingEquityQuotes builds its own stream address and does not read this value.
    ''' </summary>
    Private _StreamingURL As String
    Private Property StreamingURL As String
        Get
            Return _StreamingURL
        End Get
        Set(value As String)
            _StreamingURL = value
        End Set
    End Property
    Friend Sub SetupAltProcessor()


    End Sub


#Region "OAuth"
    ''' <summary>
    ''' All Sign* overloads end in the seven-argument SignURL; the public ones differ only in the
    ''' HTTP method they pass and in whether the default APIHost or a caller-given host is used.
    ''' </summary>
    Public Function SignDeleteURL(ByVal url As String) As OrderProcessParameters
        Return SignURL(url, "DELETE")
    End Function
    Public Function SignPostURL(ByVal url As String) As OrderProcessParameters
        Return SignURL(url, "POST")
    End Function
    Public Function SignURL(ByVal url As String) As OrderProcessParameters
        Return SignURL(url, "GET")
    End Function
    ''' <summary>
    ''' The APIHost parameter shadows the property of the same name, so the host passed by the
    ''' caller is the one used, and the method is always GET.
    ''' </summary>
    Public Function SignURLWithhost(ByVal url As String, APIHost As String) As OrderProcessParameters
        Return SignURL(APIHost, url, OAuth_Consumer_Key, OAuth_Consumer_Secret, OAuth_Token, OAuth_Token_Secret, "GET")
    End Function
    Public Function SignURL(ByVal url As String, ByVal HttpMethod As String) As OrderProcessParameters
        Return SignURL(url, OAuth_Consumer_Key, OAuth_Consumer_Secret, OAuth_Token, OAuth_Token_Secret, HttpMethod)
    End Function

    Private Function SignURL(ByVal url As String, ByVal oauth_consumer_key As String, ByVal oauth_consumer_secret As String, ByVal oauth_token As String, ByVal oauth_token_secret As String, ByVal HttpMethod As String) As OrderProcessParameters
        Return SignURL(APIHost, url, oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, HttpMethod)
    End Function
    ''' <summary>
    ''' Joins host and path, then normalizes the result through Uri.AbsoluteUri, so a relative or
    ''' malformed combination throws UriFormatException here. For example APIHost plus
    ''' "/v1/user/profile" becomes one absolute URL. Authorization is a bearer header built from
    ''' oauth_token alone; the method string is only stored for the sender to use.
    ''' </summary>
    Private Function SignURL(ByVal host As String, ByVal url As String, ByVal oauth_consumer_key As String, ByVal oauth_consumer_secret As String, ByVal oauth_token As String, ByVal oauth_token_secret As String, ByVal HttpMethod As String) As OrderProcessParameters
        ' The host is part of the format string, so the result is the host followed directly by
        ' url; a url of Nothing formats to the bare host.
        Dim newurl As String = String.Format(host + "{0}", url)
        Dim urig As New Uri(newurl)
        Dim p As New OrderProcessParameters
        p.URL = urig.AbsoluteUri

        p.Headers.Item(Net.HttpRequestHeader.Authorization) = "Bearer " + oauth_token
        p.Method = HttpMethod
        Return p
    End Function


#End Region


    ''' <summary>
    ''' Copies symbol and expiry from the node. When an element is absent the defaults are used:
    ''' symbol becomes "0", and the default Now is converted to a string before it reaches
    ''' SetExpiration.
    ''' </summary>
    Private Sub FillExpirationDateFromProductLookUp(node As XElement, ByVal chain As OptionChainSuperBase)
        With chain
            .symbol = GetValueByType(node, "symbol", 0)
            .SetExpiration(GetValueByType(node, "expiry", Now))
        End With
    End Sub
    ''' <summary>
    ''' Fills an OptionChain from a reply node: shared fields come from
    ''' FillExpirationDateFromProductLookUp, then the price and volume fields are read with zero
    ''' defaults.
    ''' </summary>
    Private Sub DeSerializeOptionsFromOptionExpirationResponse(node As XElement, chain As OptionChain)
        FillExpirationDateFromProductLookUp(node, chain)
        Dim change As Decimal
        With chain
            .strikePrice = GetValueByType(node, "strike", 0)
            ' The comparison is case-sensitive: only the exact text Call yields Call, and any
            ' other value, including the default CALL used when the element is absent, yields Put.
            .OptionType = If(GetValueByType(node, "optiontype", "CALL") = "Call", OptionChain.EnumchainType.Call, OptionChain.EnumchainType.Put)

            .ask = GetValueByType(node, "askprice", 0)
            .bid = GetValueByType(node, "bidprice", 0)
            .totalVolume = GetValueByType(node, "volume", 0)
            .openInterest = GetValueByType(node, "openinterest", 0)
            .lastTrade = GetValueByType(node, "lastprice", 0)
            change = GetValueByType(node, "change", 0)
            ' The reply gives the change, not the previous close, so it is derived: last 2.50 with
            ' change 0.30 gives prevClose 2.20.
            .prevClose = .lastTrade - change
        End With
    End Sub
    ''' <summary>
    ''' Begin Xml Processor
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="XmlString"></param>
    ''' <param name="dr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function ProcessXML(e As EnumServicesSubTypes, ByVal XmlString As String, ByVal dr As DataRouter) As Object


        ' Error replies are detected by raw text before any XML parsing, and the caller gets
        ' Nothing for them.
        If XmlString.Contains("<type>Error</type>") Then
            Return Nothing
        End If

        ' With whitespace ignored, no whitespace text nodes are created, so m.FirstNode is the
        ' root element that every case below casts to XElement; a comment or processing
        ' instruction before the root would make that cast fail.
        Dim ioptions As New XmlReaderSettings
        ioptions.IgnoreWhitespace = True
        Dim m As XDocument = XDocument.Load(XmlReader.Create(New IO.StringReader(XmlString), ioptions))
        XmlString = Nothing '<-- to save memory, we no longer need this

        Dim dList As Object = Nothing
        Dim r As String = e.ToString + "Response"
        Select Case e
            ' Balances: values are read first into the intermediate Balances object and then
            ' copied field by field into the AccountBalance that is returned in a one-item list.
            ' The account id comes from the router's ACCTID entry, not from the reply.
            Case EnumServicesSubTypes.AccountBalanceRequest
                dList = New List(Of AccountBalance)
                Dim ab As New AccountBalance
                Dim acctid As String = CType(dr.AdditionalParameters.Item("ACCTID"), String)
                Dim b As XElement = m.FirstNode
                Dim Balances As New A.AccountBalance
                ' Margin figures are read only when a margin element exists; for a cash account
                ' they keep their defaults. Both stock and day-trading buying power are taken from
                ' stock_buying_power.
                If b.Element("margin") IsNot Nothing Then
                    With b.Element("margin")
                        Balances.fedcall = GetValueByType(.Self, "fed_call", 0)
                        Balances.BuyingPower.stock = GetValueByType(.Self, "stock_buying_power", 0)
                        Balances.BuyingPower.daytrading = GetValueByType(.Self, "stock_buying_power", 0)
                        Balances.BuyingPower.options = GetValueByType(.Self, "option_buying_power", 0)
                        Balances.Securities.shortstocks = GetValueByType(.Self, "stock_short_value", 0)
                    End With
                End If
                With Balances
                    .shortmv = GetValueByType(b, "short_market_value", 0)
                    .longmv = GetValueByType(b, "long_market_value", 0)
                    .Securities.longoptions = GetValueByType(b, "option_long_value", 0)
                    .Securities.longstocks = GetValueByType(b, "stock_long_value", 0)
                    .Securities.shortoptions = GetValueByType(b, "option_short_value", 0)
                    .cashbalance = GetValueByType(b, "total_cash", 0)
                End With
                With ab
                    .BrokerID = ProviderID
                    .accountID = acctid
                    ' The account type is parsed case-insensitively and only when
                    ' ToolSet.EnumIsDefined accepts the text; otherwise AccountBalanceType keeps
                    ' its default. A missing element is treated as CASH.
                    If ToolSet.EnumIsDefined(GetType(AccountBalance.EnumAccountBalanceType), GetValueByType(b, "account_type", "CASH")) Then
                        .AccountBalanceType = [Enum].Parse(GetType(AccountBalance.EnumAccountBalanceType), GetValueByType(b, "account_type", "CASH"), True)
                    End If

                    .cashAvailableForInvestment = Balances.Money.cashavailable
                    .cashAvailableForWithdrawal = Balances.BuyingPower.cashavailableforwithdrawal
                    .cashBalance = Balances.cashbalance   'The total cash, it can be negative because we still have a margin call and still pending before the account become fully margin
                    .dtBalance = Balances.BuyingPower.daytrading
                    .fedCall = Balances.fedcall
                    .marginBalance = Balances.Money.marginbalance
                    .marginEquity = Balances.marginmv
                    .netAccountValue = Balances.accountvalue

                    .maxAvailableForWithdrawal = Balances.BuyingPower.cashavailableforwithdrawal
                    .totalLongValue = Balances.Securities.totalLongValue
                    .totalShortValue = Balances.Securities.totalShortValue
                    .totalSecuritiesMktValue = Balances.Securities.total
                End With
                b = Nothing
                Balances = Nothing
                ab.BrokerID = ProviderID
                dList.Add(ab)
                ab = Nothing
                Return dList
            ' Accounts: only children of the root whose local name is account become entries, each
            ' labeled Live. Each such child must have an account_number element, since .Value is
            ' read from it directly.
            Case EnumServicesSubTypes.AccountList
                dList = New List(Of garleDor.Abstracts.Account)
                Dim b As XElement = m.FirstNode
                If b IsNot Nothing Then
                    For Each bi As XElement In b.Elements
                        If bi.Name.LocalName = "account" Then
                            Dim listitem As New garleDor.Abstracts.Account
                            With listitem
                                .accountID = bi.Element("account_number").Value
                                .accountDesc = "Live"
                                .BrokerID = ProviderID
                                dList.Add(listitem)
                            End With
                        End If
                    Next
                End If
                Return dList
            ' Expirations: each child element's text becomes one expiration date, while symbol and
            ' DataOwnerKey are copied from the original request rather than from the reply. The
            ' cast requires OriginalRequestObject to be an OptionChainExpirationDateRequest.
            Case EnumServicesSubTypes.OptionExpiredatesRequest
                dList = New List(Of garleDor.Abstracts.OptionChainExpirationDate)
                Dim b As XElement = m.FirstNode
                Dim listitem As New garleDor.Abstracts.OptionChainExpirationDate
                Dim datelist As New List(Of Date)
                Dim requestobject = CType(dr.OriginalRequestObject, garleDor.Abstracts.OptionChainExpirationDateRequest)
                For Each node In b.Elements
                    listitem = New garleDor.Abstracts.OptionChainExpirationDate
                    With listitem
                        .DataOwnerKey = requestobject.DataOwnerKey
                        .SetExpiration(node.Value)
                        .symbol = requestobject.symbol
                    End With
                    dList.Add(listitem)
                Next
                datelist = Nothing
                listitem = Nothing

                Return dList
            ' Option chain, two modes. In strikes-only mode every child gives one strike, and
            ' expiration, symbol and type come from the request. Otherwise only nodes with a
            ' displaydata element whose expiry equals the requested date are kept. In both modes
            ' seenStrikes keeps only the first entry per strike price, so a call and a put at the
            ' same strike yield a single item.
            Case EnumServicesSubTypes.OptionChainRequest
                Dim OriginalOptionRequest = CType(dr.OriginalRequestObject, garleDor.Abstracts.OptionChainRequest)
                Dim d As New List(Of garleDor.Abstracts.OptionChain)


                Dim b As XElement = m.FirstNode
                Dim listitem As New garleDor.Abstracts.OptionChain
                Dim expd As XElement
                Dim expday As Date = OriginalOptionRequest.GetExpiration
                Dim currdate As Date = Now
                Dim seenStrikes As New List(Of Decimal)
                If OriginalOptionRequest.RequiresStrikesOnly Then
                    b = m.FirstNode
                    For Each node In b.Elements
                        listitem = New garleDor.Abstracts.OptionChain
                        listitem.strikePrice = GetValueByType(node, "strike", 0)
                        If seenStrikes.Contains(listitem.strikePrice) Then
                            Continue For
                        End If
                        With listitem
                            .DataOwnerKey = OriginalOptionRequest.DataOwnerKey
                            .SetExpiration(OriginalOptionRequest.GetExpiration)
                            .symbol = OriginalOptionRequest.symbol
                            .OptionType = OriginalOptionRequest.OptionType
                        End With
                        seenStrikes.Add(listitem.strikePrice)
                        d.Add(listitem)
                    Next
                Else
                    For Each node In b.Elements
                        expd = node.Element("displaydata")
                        If expd IsNot Nothing Then
                            ' CDate parses with the current culture and throws on text it cannot
                            ' read, which ends ProcessXML with that exception.
                            currdate = CDate(expd.Element("expiry").Value)
                            If currdate = expday Then
                                'at this point we just grab all the currdate=expday items
                                listitem = New garleDor.Abstracts.OptionChain
                                DeSerializeOptionsFromOptionExpirationResponse(expd, listitem)
                                If Not seenStrikes.Contains(listitem.strikePrice) Then
                                    listitem.DataOwnerKey = OriginalOptionRequest.DataOwnerKey
                                    seenStrikes.Add(listitem.strikePrice)
                                    d.Add(listitem)
                                End If
                            End If

                            ' Scanning stops at the first later expiry, which relies on the reply
                            ' listing expiries in ascending order. Example: for a request of
                            ' 2015-03-20 with nodes expiring 03-13, 03-20, 03-20 and 03-27, the
                            ' first is skipped, the two 03-20 nodes are considered, and the loop
                            ' ends at 03-27.
                            If currdate > expday Then
                                'exit on the first exp date after the request exp date
                                Exit For
                            End If
                        End If
                    Next
                End If
                seenStrikes = Nothing
                expd = Nothing
                b = Nothing
                listitem = Nothing
                Return d
            ' Quotes: one Quote per child of the root. The local prevclose variable actually holds
            ' the reply's change, so with last 100 and change -1.5 the stored prevClose is 101.5.
            Case EnumServicesSubTypes.Quote, EnumServicesSubTypes.Quote_Pending_Approval
                dList = New List(Of garleDor.Abstracts.Quote)
                Dim b As XElement = m.FirstNode
                Dim listitem As garleDor.Abstracts.Quote
                Dim prevclose As Decimal = 0
                For Each node In b.Elements
                    listitem = New garleDor.Abstracts.Quote

                    ' IsDataReady is false while the fields are filled and true once the With
                    ' block ends; only quotes still ready after SetFromSymbol are finalized and
                    ' added.
                    listitem.IsDataReady = False 'make sure all the other functions that subscribe to the data are aware
                    prevclose = GetValueByType(node, "change", 0)
                    With listitem
                        .symbol = GetValueByType(node, "symbol", "") 'make sure it is from the actual response and not a made up symbol
                        .symbolDesc = GetValueByType(node, "description", "")

                        .lastTrade = GetValueByType(node, "last", 0)
                        .totalVolume = GetValueByType(node, "volume", 0)
                        .high = GetValueByType(node, "high", 0)
                        .low = GetValueByType(node, "low", 0)
                        .prevClose = .lastTrade - prevclose
                        .bid = GetValueByType(node, "bid", 0)
                        .ask = GetValueByType(node, "ask", 0)
                        .askSize = GetValueByType(node, "asksize", 0)
                        .bidSize = GetValueByType(node, "bidsize", 0)
                        .open = GetValueByType(node, "open", 0)
                        .low52 = GetValueByType(node, "week_52_low", 0)
                        .high52 = GetValueByType(node, "week_52_high", 0)
                        .numTrades = GetValueByType(node, "trade_count", 0)
                        .IsDataReady = True
                    End With
                    listitem.SetFromSymbol(listitem.symbol)
                    If listitem.IsDataReady Then
                        listitem.ApplyFinalSettings()
                        dList.Add(listitem)
                    End If
                Next

                Return dList
            ' Product lookup has no parsing here: the list stays empty, and control leaves the
            ' Select and reaches the final Return dList.
            Case EnumServicesSubTypes.ProductLookup, EnumServicesSubTypes.ProductLookupRequest
                dList = New List(Of garleDor.Abstracts.ProductLookUp)
                r = "ProductLookupResponse"
            ' Positions: the sign of cost_basis decides the side, and the stored basis is its
            ' absolute value, so -1500 gives costBasis 1500 and Short. Missing account_number or
            ' symbol fall back to "0".
            Case EnumServicesSubTypes.AccountPositionsRequest
                dList = New List(Of garleDor.Abstracts.AccountPosition)
                Dim l = CType(dr.AdditionalParameters.Item("ACCTID"), String)
                Dim b As XElement = m.FirstNode
                Dim unusedNode As XElement
                Dim listitem As garleDor.Abstracts.AccountPosition
                For Each node In b.Elements
                    Dim cb As Decimal
                    listitem = New garleDor.Abstracts.AccountPosition

                    cb = GetValueByType(node, "cost_basis", 0)
                    With listitem

                        .BrokerID = ProviderID
                        .accountID = GetValueByType(node, "account_number", 0)
                        .symbol = GetValueByType(node, "symbol", 0)
                        .qty = GetValueByType(node, "quantity", 0)
                        .costBasis = Math.Abs(cb)


                        .longOrShort = If(cb < 0, AccountPosition.EnumLongShort.Short, AccountPosition.EnumLongShort.Long)
                    End With

                    dList.Add(listitem)
                Next
                ' An empty reply still returns one entry: a position carrying the requested
                ' account id with MarkForRemoval set, so the result is never an empty list.
                If CType(dList, List(Of garleDor.Abstracts.AccountPosition)).Count = 0 Then
                    listitem = New garleDor.Abstracts.AccountPosition
                    With listitem
                        .BrokerID = ProviderID
                        .accountID = l
                        .MarkForRemoval()
                    End With
                    dList.Add(listitem)
                End If
                b = Nothing
                unusedNode = Nothing
                listitem = Nothing
                Return dList
            ' Orders: one OrderList per child, with the account id taken from the router's ACCTID
            ' entry. The option fields at the end are copied from the Quote, which holds the
            ' converted option symbol only when option_symbol was present.
            Case EnumServicesSubTypes.OrderListRequest
                dList = New List(Of garleDor.Abstracts.OrderList)
                Dim b As XElement = m.FirstNode
                Dim l = CType(dr.AdditionalParameters.Item("ACCTID"), String)
                Dim listitem As garleDor.Abstracts.OrderList
                For Each node In b.Elements
                    listitem = New garleDor.Abstracts.OrderList
                    With listitem
                        .BrokerID = ProviderID
                        .accountID = l
                        .symbol = GetValueByType(node, "symbol", "")
                        ' In VB a string compared with Nothing treats Nothing as empty, so both a
                        ' missing and an empty option_symbol skip the conversion.
                        If GetValueByType(node, "option_symbol", Nothing) <> Nothing Then
                            'if the symbol value is not nothing than it is an option symbol and the quote object will be converted and updated
                            .Quote.ConvertFromOptionSymbology(GetValueByType(node, "option_symbol", Nothing))
                        End If
                        .limitPrice = GetValueByType(node, "price", 0)
                        .stopPrice = GetValueByType(node, "stop_price", 0)
                        .filledQuantity = GetValueByType(node, "last_fill_quantity", 0)

                        .orderedQuantity = GetValueByType(node, "quantity", 0)
                        ' Only gtc maps to GTC; anything else, including the default text nothing
                        ' produced by ToLower, becomes Day.
                        Select Case GetValueByType(node, "duration", "Nothing").ToLower
                            Case "gtc"
                                .orderTerm = OrderBase.EnumOrderTerm.GTC
                            Case Else
                                .orderTerm = OrderBase.EnumOrderTerm.Day
                        End Select


                        .orderId = GetValueByType(node, "id", 0)
                        .orderPlacedTime = GetValueByTypeAsDate(node, "create_date", Now)
                        .orderExecutedTime = GetValueByTypeAsDate(node, "transaction_date", Now)
                        ' Status is first parsed case-insensitively as an enum name; otherwise
                        ' pending, filled and canceled are mapped by hand, and any other text
                        ' leaves orderStatus at its default.
                        If ToolSet.EnumIsDefined(GetType(OrderBase.EnumOrderStatus), GetValueByType(node, "status", "Nothing")) Then
                            .orderStatus = [Enum].Parse(GetType(OrderBase.EnumOrderStatus), GetValueByType(node, "status", "Nothing"), True)
                        Else
                            Select Case GetValueByType(node, "status", "Nothing").ToLower
                                Case "pending"
                                    .orderStatus = OrderBase.EnumOrderStatus.OrderSent_SentToMkt_AcceptedByMkt
                                Case "filled"
                                    .orderStatus = OrderBase.EnumOrderStatus.DoneForDay_Executed_FullyFilled_Internal
                                Case "canceled"
                                    .orderStatus = OrderBase.EnumOrderStatus.CnxlConfirmed_Canceled
                            End Select
                        End If

                        If ToolSet.EnumIsDefined(GetType(OrderBase.EnumPriceType), GetValueByType(node, "type", "Nothing")) Then
                            .priceType = [Enum].Parse(GetType(OrderBase.EnumPriceType), GetValueByType(node, "type", "Nothing"), True)
                        End If

                        ' Side follows the same pattern: enum name first, then the open and close
                        ' sides mapped to Buy, Sell, Buy_to_Cover or Sell_to_Cover; unknown text
                        ' leaves orderAction unchanged.
                        If ToolSet.EnumIsDefined(GetType(OrderBase.enumOrderAction), GetValueByType(node, "side", "Nothing")) Then
                            .orderAction = [Enum].Parse(GetType(OrderBase.enumOrderAction), GetValueByType(node, "side", "Nothing"), True)
                        Else
                            Select Case GetValueByType(node, "side", "Nothing").ToLower
                                Case "buy_to_open"
                                    .orderAction = OrderBase.enumOrderAction.Buy
                                Case "sell_to_open"
                                    .orderAction = OrderBase.enumOrderAction.Sell
                                Case "buy_to_close"
                                    .orderAction = OrderBase.enumOrderAction.Buy_to_Cover
                                Case "sell_to_close"
                                    .orderAction = OrderBase.enumOrderAction.Sell_to_Cover
                                Case "canceled"
                                    .orderAction = OrderBase.enumOrderAction.Buy
                            End Select
                        End If

                        .expDay = .Quote.expirationDay
                        .expMonth = .Quote.expirationMonth
                        .expYear = .Quote.expirationYear
                        .callPut = .Quote.OptionType
                        .strikePrice = .Quote.strikePrice
                        ' executedPrice and limitPrice are both read from the same price element.
                        .executedPrice = GetValueByType(node, "price", 0)


                    End With

                    dList.Add(listitem)
                Next
                b = Nothing
                listitem = Nothing


                Return dList
            ' Cancel reply: the result is a new DataRouter with the same path and type, carrying
            ' one OrderList as its Data, rather than a list. A status that is not an enum name
            ' becomes fully filled only for FILLED; every other value becomes Rejected.
            Case EnumServicesSubTypes.Order_Que_Cancel
                Dim b As XElement = m.FirstNode
                Dim listitem As garleDor.Abstracts.OrderList
                Dim cancelrouter = New DataRouter(dr.ServicePath, Nothing, dr.DataRouterType)

                listitem = New garleDor.Abstracts.OrderList
                With listitem
                    .BrokerID = ProviderID
                    If ToolSet.EnumIsDefined(GetType(OrderBase.EnumOrderStatus), GetValueByType(b, "status", "Nothing")) Then
                        .orderStatus = [Enum].Parse(GetType(OrderBase.EnumOrderStatus), GetValueByType(b, "status", "Nothing"), True)
                    Else
                        Select Case GetValueByType(b, "status", "Nothing").ToUpper
                            Case "FILLED"
                                .orderStatus = OrderBase.EnumOrderStatus.DoneForDay_Executed_FullyFilled_Internal
                            Case Else
                                .orderStatus = OrderBase.EnumOrderStatus.Rejected
                        End Select
                    End If
                    ' The original request object is attached to the returned router only when the
                    ' cancel was not rejected.
                    If .orderStatus <> OrderBase.EnumOrderStatus.Rejected Then
                        cancelrouter.OriginalRequestObject = dr.OriginalRequestObject
                    End If
                    .orderId = GetValueByType(b, "id", 0)

                    cancelrouter.Data = listitem
                End With

                listitem = Nothing
                b = Nothing
                Return cancelrouter
            ' Order placement reply: the original request is cast to Order and copied into a new
            ' router. A status of OK maps to fully filled, and any other non-enum value maps to
            ' Rejected.
            Case EnumServicesSubTypes.Order_Que
                Dim orderpostsend = New DataRouter(dr.ServicePath, Nothing, dr.DataRouterType)
                orderpostsend.OriginalRequestObject = CType(dr.OriginalRequestObject, Order).Copy
                Dim b As XElement = m.FirstNode
                Dim listitem As garleDor.Abstracts.OrderList
                listitem = New garleDor.Abstracts.OrderList
                With listitem
                    .BrokerID = ProviderID
                    ' If reading the reply throws, the order keeps whatever id and status were set
                    ' before the failure, and the router is still returned.
                    Try
                        .orderId = GetValueByType(b, "id", 0)
                        .clientOrderId = .orderId
                        If ToolSet.EnumIsDefined(GetType(OrderBase.EnumOrderStatus), GetValueByType(b, "status", "Nothing")) Then
                            .orderStatus = [Enum].Parse(GetType(OrderBase.EnumOrderStatus), GetValueByType(b, "status", "Nothing"), True)
                        Else
                            Select Case GetValueByType(b, "status", "Nothing").ToUpper
                                Case "OK"
                                    .orderStatus = OrderBase.EnumOrderStatus.DoneForDay_Executed_FullyFilled_Internal
                                Case Else
                                    .orderStatus = OrderBase.EnumOrderStatus.Rejected
                            End Select
                        End If
                    Catch ex As Exception

                    End Try

                    orderpostsend.Data = listitem
                End With
                listitem = Nothing

                Return orderpostsend

            Case Else
                Return Nothing
        End Select
        ' Reached only by the product lookup cases, since every other case returns from inside the
        ' Select.
        Return dList
    End Function
    ''' <summary>
    ''' String.Replace is ordinal and case-sensitive, so only lowercase xmlns is renamed, and every
    ''' occurrence in the text is renamed, not just attribute names.
    ''' </summary>
    Private Function EscapeXmlns(dateStr As String) As String
        Return dateStr.Replace("xmlns", "XXXXX_xmlns")
    End Function
    ''' <summary>
    ''' The element text is converted implicitly to Date under the current culture. When that
    ''' conversion throws, the result is Now regardless of def, and a missing element falls back to
    ''' def converted back from text.
    ''' </summary>
    Private Function GetValueByTypeAsDate(node As XElement, val As String, def As String) As DateTime
        Dim d As Date
        Try
            d = GetValueByType(node, val, def)
        Catch ex As Exception
            d = Now
        End Try
        Return d

    End Function
    ''' <summary>
    ''' A string name converts to an XName with no namespace, so in namespaced XML the element is
    ''' not found and def is returned. An element that exists but is empty yields an empty string,
    ''' not def.
    ''' </summary>
    Private Function GetValueByType(node As XElement, name As String, def As String) As String
        Return If(node.Element(name) Is Nothing, def, node.Element(name).Value)
    End Function
    Private Function GetAttributeValueByType(node As XElement, name As String, def As String) As String
        Return If(node.Attribute(name) Is Nothing, def, node.Attribute(name).Value)
    End Function

    ''' <summary>
    ''' Market data and account services get 502, order services get 1002, and any other service
    ''' type also falls through to 1002.
    ''' </summary>
    Protected Overrides Function MinRequestTime(ByVal t As DataProviderBaseExtension.EnumServicesTypes) As Integer
        Select Case t
            Case DataProviderBaseExtension.EnumServicesTypes.MarketDataServices, DataProviderBaseExtension.EnumServicesTypes.AccountServices

                Return 502
            Case DataProviderBaseExtension.EnumServicesTypes.OrderServices
                Return 1002
        End Select
        Return 1002
    End Function
    ''' <summary>
    ''' Builds the symbol text for a quote. Expired options get an OPTIONEXP prefix; live options
    ''' end up with the ToOptionSymbology result, because that assignment replaces the formatted
    ''' query text. Indexes get a leading $ (SPX becomes $SPX), and $COMP or $COMPX is replaced by $
    ''' plus QuoteNASD. Any exception yields ERRORSYMBOL.
    ''' </summary>
    Private Function convertToQuoteSymbol(fc As garleDor.Abstracts.Quote) As String
        Dim quotesym As String
        Try
            Select Case fc.type
                Case Quote.Enumtype.Option
                    If fc.OptionIsExpired Then
                        quotesym = String.Concat("OPTIONEXP", fc.symbol)
                    Else
                        quotesym = String.Format("underlying={0}&expiration={1}-{2}-{3}&type={4}&strike={5}", fc.optionUnderlier, fc.expirationYear, fc.expirationMonth, fc.expirationDay, fc.OptionType.ToString, fc.strikePrice)
                        quotesym = fc.ToOptionSymbology
                    End If

                Case Quote.Enumtype.Index
                    quotesym = If(fc.symbol.StartsWith("$"), fc.symbol, String.Concat("$", fc.symbol))
                    If quotesym = "$COMPX" OrElse quotesym = "$COMP" Then
                        quotesym = String.Concat("$", QuoteNASD)
                    End If
                Case Else
                    quotesym = fc.symbol
            End Select
        Catch ex As Exception
            quotesym = "ERRORSYMBOL"
        End Try
        Return quotesym
    End Function
    Private Function ConvertToOAuthString(s As String) As String
        Return OAuth.OAuthBase.UrlEncode(s)
    End Function
    Public Overrides Function GetURLBasedOnSubService(dr As DataRouter) As OrderProcessParameters
        Return GetURLBasedOnSubService(dr, APIHost)
    End Function
    ''' <summary>
    ''' Maps a service subtype to a relative path and signs it. Only Order_Que is a POST, and that
    ''' branch signs against APIHost, while GETs use HostURL. A subtype not listed leaves url
    ''' Nothing, which signs to the bare host.
    ''' </summary>
    Public Overloads Function GetURLBasedOnSubService(dr As DataRouter, HostURL As String) As OrderProcessParameters
        Dim isPost As Boolean = False
        Dim url As String = Nothing
        Dim p As New OrderProcessParameters()


        Select Case dr.ServicePath
            ' Product lookup stores the request object and returns the empty parameters without
            ' signing, so URL stays Nothing and Services_DoWork_Thread sends nothing for it.
            Case EnumServicesSubTypes.ProductLookupRequest
                Dim obj As ProductLookUpRequest = dr.Data
                dr.OriginalRequestObject = obj
                url = ProductLookup(obj.company, obj.Type.ToString)
                Return p
            Case EnumServicesSubTypes.OptionChainRequest  'Release 1.1
                Dim obj As garleDor.Abstracts.OptionChainBase = dr.Data
                ' The expiration is written as yyyy-MM-dd, which must match the expiry the reply
                ' parser compares against the requested date.
                url = String.Format("/v1/markets/options/chains?symbol={0}&expiration={1}", obj.symbol, obj.ToExpirationDate.ToString("yyyy-MM-dd"))

            Case EnumServicesSubTypes.OptionExpiredatesRequest  'Release 1.1
                Dim obj As garleDor.Abstracts.OptionChainExpirationDateRequest = dr.Data
                url = String.Format("/v1/markets/options/expirations?symbol={0}", obj.symbol)

            Case EnumServicesSubTypes.Order_Que
                ' Here Data is expected to be indexable with the account id at position 0; the
                ' other account cases below treat Data itself as the account id.
                url = String.Format("/v1/accounts/{0}/orders", dr.Data(0))
                isPost = True
            Case EnumServicesSubTypes.AccountList
                url = "/v1/user/profile"
            Case EnumServicesSubTypes.OrderListRequest
                url = String.Format("/v1/accounts/{0}/orders", dr.Data)
            Case EnumServicesSubTypes.AccountBalanceRequest
                url = String.Format("/v1/accounts/{0}/balances", dr.Data)
            Case EnumServicesSubTypes.AccountPositionsRequest
                url = String.Format("/v1/accounts/{0}/positions", dr.Data)

            Case EnumServicesSubTypes.Quote, EnumServicesSubTypes.Quote_Pending_Approval
                ' A fixed symbol is always inserted at index 0. Distinct runs before $ is
                ' stripped, so $SPX and SPX would both survive and become duplicates. Example:
                ' quotes $SPX, AAPL, AAPL give the fixed symbol, SPX and AAPL, joined by commas
                ' and then URL-encoded, which turns each comma into %2C.
                Dim syms = CType(dr.Data, List(Of Quote)).Select(Function(q) q.symbol).ToList
                syms.Insert(0, "MSFT")
                url = String.Format("/v1/markets/quotes?symbols={0}", ConvertToOAuthString(String.Join(",", syms.Distinct.ToArray).Replace("$", "")))
                syms = Nothing
            Case EnumServicesSubTypes.ChartsRequest
                ' Charts are built entirely by the base class and are not signed here.
                Return MyBase.GetURLBasedOnSubService(dr)
        End Select
        Dim op As OrderProcessParameters
        If isPost Then
            op = SignPostURL(url)
        Else
            op = SignURLWithhost(url, HostURL)
        End If

        Return op
    End Function

    ''' <summary>
    ''' Path addressing one existing order by account and order id; CancelOrder sends a DELETE to
    ''' it.
    ''' </summary>
    Private Function GetOrderURL(ByVal ord As OrderBase) As String
        Return String.Format("/v1/accounts/{0}/orders/{1}", ord.accountID, ord.orderId)
    End Function
    Private Function GetAddOrderURL(ByVal ord As OrderBase) As String
        Return String.Format("/v1/accounts/{0}/orders", ord.accountID)
    End Function
    ''' <summary>
    ''' The order fields are appended as a query string to the signed POST URL.
    ''' Services_DoWork_Thread later splits at the first question mark and sends the part after it
    ''' as a form-encoded body, so the fields never travel in the URL itself.
    ''' </summary>
    Friend Overrides Function PlaceOrder(o As garleDor.Abstracts.Order) As OrderProcessParameters
        Dim url As OrderProcessParameters = SignPostURL(GetAddOrderURL(o))
        Dim orderSpecificParams As String
        If o.IsAdvancedOptionOrdertype Then
            orderSpecificParams = GetAdvancedOptionsOrderDetails(o)
        Else
            orderSpecificParams = GetRegularOrder(o)
        End If

        url.URL = url.URL & "?" & orderSpecificParams
        Return url
    End Function

    ''' <summary>
    ''' Joins pairs as key=value separated by ampersands, in the order the dictionary enumerates
    ''' them, without encoding the values. The first pair gets no leading ampersand because an unset
    ''' string equals Nothing. {class: equity, symbol: SPY} gives class=equity&amp;symbol=SPY; an
    ''' empty dictionary returns Nothing.
    ''' </summary>
    Private Function BuildOrderParams(params As Dictionary(Of String, String)) As String
        Dim str As String = Nothing
        Dim pair As String = Nothing
        For Each kv As KeyValuePair(Of String, String) In params
            pair = kv.Key & "=" & kv.Value
            If str <> Nothing Then str &= "&"
            str &= pair
        Next
        Return str
    End Function

    ''' <summary>
    ''' The top level keeps only class, symbol, duration and type, plus price unless the order is a
    ''' market order. Each child leg keeps side, quantity and option_symbol, with every equals sign
    ''' rewritten to carry the leg index. cnt starts at 0 and rises once per child, so legs are
    ''' numbered 0, 1, 2 in the order of o.Orders.
    ''' </summary>
    Private Function GetAdvancedOptionsOrderDetails(o As [Order]) As String
        Dim params = GetBaseAdvancedOptionsOrderParameters(o)
        Dim strbd As New StringBuilder
        Dim orderParams As New Dictionary(Of String, String)
        Dim cnt As Integer = 0

        params = FilterOrderParameters(params, "class,symbol,duration,type" & If(Not o.IsMarketPriceType, ",price", ""))

        strbd.Append(BuildOrderParams(params))

        For Each child In o.Orders
            'class=multileg&symbol=SPY&duration=day&side[0]=buy_to_open&quantity[0]=1&option_symbol[0]=SPY150320C00187000
            orderParams = FilterOrderParameters(GetBaseAdvancedOptionsOrderParameters(child), "side,quantity,option_symbol")
            strbd.Append("&" & BuildOrderParams(orderParams).Replace("=", String.Format("[{0}]=", cnt)))
            cnt += 1
        Next

        Return strbd.ToString
    End Function
    ''' <summary>
    ''' Single orders send the full parameter set with no filtering.
    ''' </summary>
    Private Function GetRegularOrder(o As [Order]) As String
        Return BuildOrderParams(GetBaseAdvancedOptionsOrderParameters(o))
    End Function

    ''' <summary>
    ''' Builds the complete parameter set for one order; every key is added at most once, since
    ''' Dictionary.Add throws on a duplicate. Class is combo when any child leg is an Option-type
    ''' order and multileg otherwise, and for a single order it is option or equity according to the
    ''' quote.
    ''' </summary>
    Private Function GetBaseAdvancedOptionsOrderParameters(o As [Order]) As Dictionary(Of String, String)
        Dim params As New Dictionary(Of String, String)

        If o.IsAdvancedOptionOrdertype Then
            ' class={equity,option,multileg,combo}
            If o.Orders.Any(Function(x) x.orderType = [Order].EnumOrderType.Option) Then
                params.Add("class", "combo")
            Else
                params.Add("class", "multileg")
            End If
        Else

            If o.Quote.IsOption Then
                params.Add("class", "option")
            Else
                params.Add("class", "equity")
            End If

        End If

        params.Add("symbol", o.symbol)

        ' And does not short-circuit, so both operands are evaluated. A multi-leg order without
        ' children sends an empty option_symbol when it is itself an Option-type order; otherwise
        ' the quote symbol is sent whenever the quote is an option.
        If o.IsAdvancedOptionOrdertype And Not o.HasOrders Then
            params.Add("option_symbol", If(o.orderType = [Order].EnumOrderType.Option, "", o.Quote.symbol))
        ElseIf o.Quote.IsOption Then
            params.Add("option_symbol", o.Quote.symbol)
        End If
        Select Case o.orderTerm
            Case [Order].EnumOrderTerm.GTC
                params.Add("duration", "gtc")
            Case Else
                params.Add("duration", "day")
        End Select

        Select Case o.orderAction
            Case [Order].enumOrderAction.Buy, [Order].enumOrderAction.Buy_to_Cover, [Order].enumOrderAction.Sell, [Order].enumOrderAction.Sell_to_Cover
                'side	Direction of the order <buy, buy_to_cover, sell, sell_to_close> (equity only)
                Dim actionStr As String = o.orderAction.ToString.ToLower
                ' For these four actions the result is just the lowercased enum name, for example
                ' buy or sell_to_cover. The underscore replacement changes only a name that
                ' contains an underscore but not _to_.
                params.Add("side", If(actionStr.Contains("_to_"), actionStr, actionStr.Replace("_", "_to_")))
            Case Else
                params.Add("side", o.orderAction.ToString.ToLower)
        End Select

        params.Add("quantity", o.orderedQuantity)

        Select Case o.priceType
            Case [Order].EnumPriceType.LimitOnClose, [Order].EnumPriceType.LimitOnOpen, [Order].EnumPriceType.Limit_OnClose, [Order].EnumPriceType.Limit_OnOpen
                ' Lowercase, drop underscores, then cut the leading limit: Limit_OnClose becomes
                ' limit_onclose, then limitonclose, then onclose, and LimitOnOpen becomes onopen.
                params.Add("type", o.priceType.ToString.ToLower.Replace("_", "").Substring("limit".Length))
                params.Add("price", o.limitPrice)

            Case [Order].EnumPriceType.Stop 'stop
                params.Add("type", o.priceType.ToString.ToLower)
                params.Add("stop", o.stopPrice)

            Case [Order].EnumPriceType.Limit  'limit
                params.Add("type", o.priceType.ToString.ToLower)
                params.Add("price", o.limitPrice)

            ' The type text is the lowercased enum name, so StopLimit is sent as stoplimit, with
            ' both price and stop.
            Case [Order].EnumPriceType.StopLimit 'stop_limit
                params.Add("type", o.priceType.ToString.ToLower)
                params.Add("price", o.limitPrice)
                params.Add("stop", o.stopPrice)

            ' Any other price type sends only its lowercased name, with neither price nor stop.
            Case Else
                params.Add("type", o.priceType.ToString.ToLower)

        End Select



        Return params
    End Function

    Friend Overrides Function CancelOrder(o As OrderBase) As OrderProcessParameters
        Dim cancelurl As OrderProcessParameters = SignDeleteURL(GetOrderURL(o))
        Return cancelurl
    End Function
    ''' <summary>
    ''' Worker entry for one request. e.Cancel starts true and becomes false only when a non-empty
    ''' reply is obtained and passed to ProcessBrokerResponse without throwing. Exceptions at any
    ''' stage are caught, so a failed request just leaves e.Cancel true.
    ''' </summary>
    Public Overrides Sub Services_DoWork_Thread(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

        Dim dr As DataRouter = CType(e.Argument, DataRouter)
        Dim servicesubtypes As EnumServicesSubTypes = dr.ServicePath

        e.Cancel = True
        Dim Fullresponse As String = Nothing
        Dim w As New HttpHelperSync

        Try
            Dim m As New Net.WebHeaderCollection
            Dim signedRequest As OrderProcessParameters = Nothing

            Select Case servicesubtypes

                ' Order requests are marked Postback. Placement refreshes the quote only when the
                ' order asks for it, whereas cancellation always copies in the current quote
                ' before CancelOrder builds the DELETE.
                Case EnumServicesSubTypes.Order_Que_Cancel, EnumServicesSubTypes.Order_Que
                    dr.DataRouterType = garleDor.Data.DataContainers.DataRouter.EnumDataRouterType.Postback
                    Select Case servicesubtypes
                        Case EnumServicesSubTypes.Order_Que
                            Dim ord As Order = dr.Data
                            If ord.RequiresCurrentQuote Then
                                DirectCast(ord.Quote, SuperSubBaseAbstract).CopyFrom(Master.DataManager.GetQuoteOrAdd(ord.Quote))
                            End If
                            signedRequest = PlaceOrder(ord)
                            ord = Nothing
                        Case EnumServicesSubTypes.Order_Que_Cancel
                            Dim ord = CType(dr.Data, OrderBase)
                            'change the quote with updated current one. We need to re-run the request again or we end up requesting the cached quote
                            DirectCast(ord.Quote, SuperSubBaseAbstract).CopyFrom(Master.DataManager.GetQuoteOrAdd(ord.Quote))
                            signedRequest = CancelOrder(ord)
                            ord = Nothing
                    End Select


                    If signedRequest IsNot Nothing Then
                        If signedRequest.URL <> Nothing Then
                            Dim reply As DataCompletedEventArgs
                            Dim b As New DataPostArguments
                            With b
                                ' The signed URL is split at its first question mark: the part
                                ' before it is the endpoint and the part after it becomes the form
                                ' body, which undoes the query string that PlaceOrder appended.
                                .URL = If(signedRequest.URL.Contains("?"), New Uri(signedRequest.URL.Split("?"c)(0)), New Uri(signedRequest.URL))
                                'create the Data part as needed
                                If signedRequest.URL.Contains("?") Then .Data = signedRequest.URL.Split("?"c)(1).ToString
                                .HttpMethod = signedRequest.Method
                                .Header = signedRequest.Headers
                                .ContentType = "application/x-www-form-urlencoded"
                                .UseWebclient = False

                            End With

                            reply = w.UploadStringSync(b)
                            b.Header = Nothing
                            ' The signing headers are cleared right after the send, so the token
                            ' does not stay on the request parameters.
                            signedRequest.Headers.Clear()
                            If reply IsNot Nothing Then Fullresponse = reply.Result
                            b = Nothing
                            reply = Nothing
                        End If
                    End If
                    Exit Select

                Case Else
                    Try

                        ' Other requests are marked CallBack and signed through
                        ' GetURLBasedOnSubService. Order_Que_Delete is fetched without the signed
                        ' headers; every other subtype sends them with the GET.
                        dr.DataRouterType = garleDor.Data.DataContainers.DataRouter.EnumDataRouterType.CallBack
                        signedRequest = GetURLBasedOnSubService(dr)
                        If signedRequest IsNot Nothing Then
                            If signedRequest.URL <> Nothing Then
                                Select Case servicesubtypes
                                    Case EnumServicesSubTypes.Order_Que_Delete
                                        Fullresponse = w.GetStringSync(New Uri(signedRequest.URL)).Result
                                    Case Else

                                        Dim reply As DataCompletedEventArgs = w.GetStringSyncUsingRequest(New Uri(signedRequest.URL), Nothing, signedRequest.Headers)
                                        If reply IsNot Nothing Then Fullresponse = reply.Result
                                        reply = Nothing

                                End Select
                            End If
                        End If
                    Catch ex As Exception
                    End Try

            End Select

            signedRequest = Nothing
            ' The HTTP helper is disposed before the reply is processed. An empty reply compares
            ' equal to Nothing, so it is not processed either.
            w.Dispose()
            Try
                If Fullresponse <> Nothing Then
                    e.Cancel = False
                    ProcessBrokerResponse(e, Fullresponse, dr, servicesubtypes)
                End If
            Catch ex As Exception
                e.Cancel = True
            End Try

        Catch ex As Exception

        End Try


        Fullresponse = Nothing
        dr = Nothing
        w = Nothing
    End Sub

    ''' <summary>
    ''' Loads the node's children into the given object through SuperSubBaseAbstract.LoadChildren;
    ''' if the cast or the load fails, the object is returned as it was.
    ''' </summary>
    Private Function GetResponseBasedOnSubService(ByVal obj As XElement, ByVal servicesubtype As DataPoolManager.EnumServicesSubTypes, ByVal s As BaseAbstract) As BaseAbstract
        Try

            CType(s, SuperSubBaseAbstract).LoadChildren(obj)

        Catch ex As Exception

        End Try

        Return s
    End Function
    ''' <summary>
    ''' Creates a fresh result object for the subtype and fills it from the node; any subtype not
    ''' listed returns Nothing. For expirations, symbol, IsTempData and DataOwnerKey come from the
    ''' request object s, and a failed cast leaves them unset.
    ''' </summary>
    Private Function GetResponseBasedOnSubServiceAsBaseObject(ByVal obj As XElement, ByVal servicesubtype As DataPoolManager.EnumServicesSubTypes, ByVal s As BaseAbstract) As Object
        Dim om As OptionChainExpirationDate
        Select Case servicesubtype

            Case EnumServicesSubTypes.OptionExpiredatesRequest
                om = GetResponseBasedOnSubService(obj, servicesubtype, New OptionChainExpirationDate)
                Try
                    Dim g As OptionChainExpirationDateRequest = s

                    With om
                        .symbol = g.symbol
                        .IsTempData = g.IsTempData
                        .DataOwnerKey = g.DataOwnerKey
                    End With
                    g = Nothing

                Catch ex As Exception

                End Try
                Return om
            Case EnumServicesSubTypes.ProductLookupRequest
                Return GetResponseBasedOnSubService(obj, servicesubtype, New garleDor.Abstracts.ProductLookUp)
            Case EnumServicesSubTypes.AccountBalanceRequest
                Return GetResponseBasedOnSubService(obj, servicesubtype, New AccountBalance)
            Case EnumServicesSubTypes.AccountList
                Return GetResponseBasedOnSubService(obj, servicesubtype, New Account)
            Case EnumServicesSubTypes.AccountPositionsRequest
                Dim m As AccountPosition = GetResponseBasedOnSubService(obj, servicesubtype, New AccountPosition)
                Try
                    m.LoadChildren(obj.Element("productId"))
                Catch ex As Exception

                End Try
                Return m
            Case EnumServicesSubTypes.Quote, EnumServicesSubTypes.Quote_Pending_Approval
                Dim quoteResponse = New Quote
                Try
                    ' A quote whose node carries the Invalid Symbol error text is marked for
                    ' removal and skips the all block, but product and dateTime are still loaded.
                    quoteResponse.MarkedForRemoval = obj.ToString.Contains("<errorMessage>Invalid Symbol</errorMessage>")
                    With quoteResponse
                        If Not .MarkedForRemoval Then .LoadChildren(obj.Element("all"))
                        .LoadChildren(obj.Element("product"))
                        .Load(obj.Element("dateTime"))
                    End With
                Catch ex As Exception

                End Try
                Return quoteResponse
        End Select

        Return Nothing

    End Function
    ''' <summary>
    ''' All is sent as CALL_AND_PUT; every other chain type is sent as its enum name.
    ''' </summary>
    Private Function GetOptionChainType(ByVal h As OptionChainBase.EnumchainType) As String
        Select Case h
            Case OptionChainBase.EnumchainType.All
                Return "CALL_AND_PUT"
        End Select
        Return h.ToString
    End Function
    ''' <summary>
    ''' On first use the base mapping is taken and a non-editable map with a 500 millisecond rate
    ''' limit is added, listing AccountRemove and AccountMarketDataRequest. Every AccountPositions
    ''' entry is then removed from every map.
    ''' </summary>
    Public Overrides Function GetSupportedServicesMapping() As List(Of ProviderServicesMap)
        If _SupportedServicesMapping Is Nothing Then
            _SupportedServicesMapping = MyBase.GetSupportedServicesMapping
            Dim map As New ProviderServicesMap
            With map
                .Services.Add(New ProviderServicesMapDetail(ProviderBase.EnumProviderServices.AccountRemove, 1000))
                .Services.Add(New ProviderServicesMapDetail(ProviderBase.EnumProviderServices.AccountMarketDataRequest, 500))
                .RateLimit = TimeSpan.FromMilliseconds(500)
                .RateLimitIsEditable = False
            End With
            _SupportedServicesMapping.Add(map)
            For Each map In _SupportedServicesMapping
                ' ToList copies the matches first, so the removals do not change map.Services
                ' while it is being enumerated.
                map.Services.Where(Function(s) s.Service = ProviderBase.EnumProviderServices.AccountPositions).ToList.ForEach(Sub(a) map.Services.Remove(a))
            Next
        End If

        Return _SupportedServicesMapping
    End Function

    ''' <summary>
    ''' The result starts as a ProcessingError response. When no session id exists even after one
    ''' creation attempt, it is returned unchanged.
    ''' </summary>
    Public Overrides Function RequestStreamingEquityQuotes(ListOfSymbols As IEnumerable(Of Quote)) As ProviderDataResponse(Of IEnumerable(Of StreamingObject(Of Quote)))
        Dim r As New ProviderDataResponse(Of IEnumerable(Of StreamingObject(Of Quote)))(Nothing, ProviderDataResponseStatus.EnumResponseStatus.ProcessingError)
        If RealTimeSessionID = Nothing Then CreateStreamingSession()
        If RealTimeSessionID = Nothing Then
            Return r
        End If
        Dim url = SignURL("/v1/markets/events/session")
        ' Symbols are comma-joined with every $ removed and followed by the session id. For
        ' example $SPX and AAPL are streamed as SPX,AAPL.
        StreamingHelper.QuoteStreamingURl = String.Format("https://stream.tradier.com/v1/markets/events?symbols={0}&sessionid=" + RealTimeSessionID, String.Join(",", ListOfSymbols.Select(Function(s) s.symbol).ToArray).Replace("$", ""))

        StreamingHelper.BeginStream()
        ' Draining happens under the same lock the streaming callback uses. Each pass dequeues the
        ' head item, not necessarily Q. The status becomes Successful whenever the queue had items
        ' at the check, even if nothing was dequeued, in which case Data stays Nothing.
        If StreamingEquityQue.Count > 0 Then
            Dim StreamingQuoteItem As StreamingObject(Of Quote)
            Dim qlst As New List(Of StreamingObject(Of Quote))
            SyncLock StreamingEquityQue
                For Each Q In StreamingEquityQue
                    StreamingQuoteItem = New StreamingObject(Of Quote)(New Quote)
                    If StreamingEquityQue.TryDequeue(StreamingQuoteItem) Then
                        qlst.Add(StreamingQuoteItem)
                    End If
                Next
            End SyncLock
            If qlst.Count > 0 Then r.Data = qlst
            r.ResponseStatus.Status = ProviderDataResponseStatus.EnumResponseStatus.Successful
        End If

        Return r
    End Function

    ''' <summary>
    ''' Opens the streaming session when the provider starts, so the first streaming request does
    ''' not have to create it.
    ''' </summary>
    Public Overrides Sub Initialize()
        CreateStreamingSession()
    End Sub
    ''' <summary>
    ''' The session id is cleared first, so a failed request leaves it Nothing and
    ''' RequestStreamingEquityQuotes reports ProcessingError. The POST is split at its first
    ''' question mark exactly as order posts are, and sessionid and url are read from the reply's
    ''' root only when the reply text contains sessionid.
    ''' </summary>
    Private Sub CreateStreamingSession()
        RealTimeSessionID = Nothing
        Dim url As OrderProcessParameters
        Dim w As New HttpHelperSync
        url = SignPostURL("/v1/markets/events/session")
        Dim v As DataCompletedEventArgs
        Dim b As New DataPostArguments
        With b
            .URL = If(url.URL.Contains("?"), New Uri(url.URL.Split("?"c)(0)), New Uri(url.URL))
            'create the Data part as needed
            If url.URL.Contains("?") Then .Data = url.URL.Split("?"c)(1).ToString
            .HttpMethod = url.Method
            .Header = url.Headers
            .ContentType = "application/x-www-form-urlencoded"
            .UseWebclient = False

        End With

        v = w.UploadStringSync(b)
        w.Dispose()
        If v.Result <> Nothing Then
            If v.Result.Contains("sessionid") Then
                Dim xd = IOApplication.LoadFromTextToDocument(v.Result)
                If xd IsNot Nothing Then
                    RealTimeSessionID = xd.Root.Element("sessionid").Value
                    StreamingURL = xd.Root.Element("url").Value
                End If
            End If
        End If
        ' The bearer header is handed to StreamingHelper.Headers before the request's own header
        ' collection is cleared.
        StreamingHelper.Headers.Add(url.Headers)
        b.Header = Nothing
        url.Headers.Clear()
    End Sub
    ''' <summary>
    ''' Returns a new info object on each read, with the broker enum value as its UniqueGUID.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim m As New AddinClassInfo
            With m
                .Title = "Tradier"
                .UniqueGUID = Constants.EnumBrokerType.Tradier
            End With
            Return m
        End Get
    End Property

    ''' <summary>
    ''' Keeps the entries whose key is in the comma-separated list, using exact, case-sensitive
    ''' matching; the result keeps the order of selectedkeys, not the order of the list. With
    ''' "class,symbol,duration,type" only those four keys survive.
    ''' </summary>
    Private Function FilterOrderParameters(selectedkeys As Dictionary(Of String, String), s As String) As Dictionary(Of String, String)
        Dim newDic As New Dictionary(Of String, String)
        For Each newkv As KeyValuePair(Of String, String) In selectedkeys
            If s.Split(","c).Contains(newkv.Key) Then
                newDic.Add(newkv.Key, newkv.Value)
            End If
        Next
        Return newDic
    End Function


    ''' <summary>
    ''' Returns a new OAuth v2 descriptor on each read.
    ''' </summary>
    Public Overrides ReadOnly Property Authentication As AuthenticationInfo
        Get
            Dim a As New Authentication_OAuthV2
            a.AuthenticationMethod = AuthenticationInfo.EnumAuthenticationMethod.OAuthV2
            Return a
        End Get
    End Property

    ''' <summary>
    ''' The access-token endpoint and the form body are returned as one string joined by @, and
    ''' GetAccessTokenAsync splits them apart again. The endpoint carries grant_type in its query
    ''' and the body is code= plus the verifier; no other argument is used.
    ''' </summary>
    Public Overrides Function GetAccessTokenURL(oauth_consumer_key As String, oauth_consumer_secret As String, oauth_request_token As String, oauth_token_secret As String, oauth_verifier As String) As String

        Return APIHost + "/v1/oauth/accesstoken?grant_type=authorization_code@" + String.Format("code={0}", oauth_verifier)
    End Function

    ''' <summary>
    ''' Reuses the authorize redirect URL; the second argument lands in the request_token slot,
    ''' which that method does not put into the URL.
    ''' </summary>
    Public Overrides Function GetRequestTokenURL(oauth_consumer_key As String, oauth_consumer_secret As String) As String
        Return GetAccessTokenRedirectURL(oauth_consumer_key, oauth_consumer_secret)

    End Function

    ''' <summary>
    ''' The scope list is fixed, and state is a new GUID on every call.
    ''' </summary>
    Public Overrides Function GetAccessTokenRedirectURL(oauth_consumer_key As String, request_token As String) As String
        Return APIHost + String.Format("/v1/oauth/authorize?client_id={0}&scope={1}&state={2}", oauth_consumer_key, "read,write,market,trade,stream", Guid.NewGuid.ToString)

    End Function
    ''' <summary>
    ''' WithEvents ties this helper's DataStringCompleted event to
    ''' WebClient_DataStringCompleted_AccessToken.
    ''' </summary>
    <NonSerialized()>
    Private WithEvents webClient As HttpHelper
    ''' <summary>
    ''' Posts the authorization code with Basic credentials, which are the ASCII bytes of key, colon
    ''' and secret in Base64. State tags the request with the RequestAccessToken phase, which the
    ''' completion handler uses to route the reply to ProcessTokens.
    ''' </summary>
    Public Overrides Sub GetAccessTokenAsync()
        Dim tokenUrl = GetAccessTokenURL(OAuth_Consumer_Key, OAuth_Consumer_Secret, OAuth_Token, OAuth_Token_Secret, OAuth_Verifier)
        Dim args As New DataPostArguments
        Dim credentials As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(OAuth_Consumer_Key + ":" + OAuth_Consumer_Secret))
        With args
            .URL = New Uri(tokenUrl.Split("@"c)(0))
            .Data = tokenUrl.Split("@"c)(1)
            .ContentType = "application/x-www-form-urlencoded"
            .Header.Item(Net.HttpRequestHeader.Authorization) = "Basic " + credentials
            .UseWebclient = False
            .State = OAuthSilverLight.OAuthBase.EnumProcessPhase.RequestAccessToken
        End With

        webClient.UploadStringAsync(args)

    End Sub

    ''' <summary>
    ''' Only the RequestAccessToken phase is acted on; a RequestToken completion does nothing.
    ''' </summary>
    Private Sub WebClient_DataStringCompleted_AccessToken(ByVal sender As Object, ByVal e As DataCompletedEventArgs) Handles webClient.DataStringCompleted
        Select Case CType(e.UserState, OAuthSilverLight.OAuthBase.EnumProcessPhase)
            Case OAuthSilverLight.OAuthBase.EnumProcessPhase.RequestAccessToken
                ProcessTokens(e.Result)
            Case OAuthSilverLight.OAuthBase.EnumProcessPhase.RequestToken
        End Select

    End Sub
    ''' <summary>
    ''' Besides the base cancellation, the asynchronous token request on webClient is cancelled too.
    ''' </summary>
    Public Overrides Sub CancelPendingRequest()
        MyBase.CancelPendingRequest()
        webClient.InnerClient.CancelAsync()
    End Sub
    ''' <summary>
    ''' Flattens the JSON-style reply into a query string and reads access_token from it. For
    ''' example {"access_token":"abc","expires_in":100} becomes access_token=abc&amp;expires_in=100.
    ''' Errors are cleared first, so the completion flag reflects only this reply, and a reply
    ''' without access_token or a parse failure records Bad token request.
    ''' </summary>
    Public Overrides Sub ProcessTokens(s As String)

        Errors.Clear()
        Try

            If s <> Nothing AndAlso s.Contains("access_token") Then
                s = s.Replace("'", "").Replace("{", "").Replace("}", "")
                s = s.Replace(",", "&").Replace(":", "=").Replace("""", "")

                Dim q As Dictionary(Of String, String) = ParseQuerystring(s)
                OAuth_Token = q.Item("access_token")
            Else
                Errors.Add("Bad token request")
            End If
        Catch ex As Exception
            Errors.Add("Bad token request")
        End Try
        NotifyProcessTokensComplete(Not Errors.HasErrors)
    End Sub
#Region "HTTPStreaming"

    ''' <summary>
    ''' Each stream message must have a symbol element. Under the queue lock, an entry already
    ''' pending for that symbol is updated in place; otherwise a new one is built and queued, so
    ''' repeated updates for one symbol merge between drains instead of piling up.
    ''' </summary>
    Private Sub StreamingHelper_OnStreamingDataReady(sr As String) Handles MyBase.OnStreamingDataReady
        Dim xmlDoc As XDocument = XDocument.Load(New IO.StringReader(sr))
        Dim root As XElement = xmlDoc.Elements.First
        Dim symbolstrt As String = root.Element("symbol").Value
        SyncLock StreamingEquityQue
            Dim pendingorQuote As StreamingObject(Of Quote) = StreamingEquityQue.Where(Function(d) d.Source.symbol = symbolstrt).FirstOrDefault
            Dim isNewQuote As Boolean = pendingorQuote Is Nothing
            If isNewQuote Then
                pendingorQuote = New StreamingObject(Of Quote)(New Quote)
            End If
            Dim propname As String
            For Each subnode As XElement In root.Elements
                propname = GetPropertyName(subnode)
                If propname <> Nothing Then
                    pendingorQuote.Source.SetPropertyByName(propname, ConvertNodeValue(subnode))
                End If
            Next
            If isNewQuote Then StreamingEquityQue.Enqueue(pendingorQuote)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Maps stream element names to Quote property names: bidsz becomes bidSize, asksz askSize,
    ''' price lastTrade and cvol totalVolume, while the listed names pass through unchanged. Any
    ''' other element returns Nothing and is skipped by the caller.
    ''' </summary>
    Private Function GetPropertyName(fc As XElement) As String
        Dim propName As String = fc.Name.LocalName
        Select Case propName
            Case "bidsz"
                Return "bidSize"
            Case "asksz"
                Return "askSize"
            Case "price"
                Return "lastTrade"
            Case "cvol"
                Return "totalVolume"
            Case "symbol", "bid", "ask", "open", "high", "low", "prevClose"
                Return fc.Name.LocalName

        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the raw element text; no type conversion happens here.
    ''' </summary>
    Private Function ConvertNodeValue(fc As XElement) As Object
        Dim propName As String = fc.Name.LocalName
        Return fc.Value
    End Function

#End Region

End Class
End Namespace
