' Connects the trading platform to a broker's REST API and turns each data-router request into an
' HTTP call and back into platform objects. Services_DoWork_Thread takes a DataRouter and gets a
' signed URL from GetURLBasedOnSubService, or from PlaceOrder or CancelOrder for order routes. It
' sends the request synchronously and hands any non-empty reply to ProcessBrokerResponse, while
' ProcessXML parses JSON replies by service type. SymbolSearches maps quotes to the broker's
' numeric symbol ids and BADSymbolSearches holds symbols a search failed to find; URL building,
' quote parsing, positions and orders all depend on that shared cache. A quote, chart or option
' request for a symbol without a cached id therefore first issues a search or triggers a quote
' lookup, and only a later request can use the id. Tokens are fetched asynchronously through the
' WithEvents webClient, and ProcessTokens stores the bearer token and the API host that later
' requests are signed against.
Imports SylaTro.Communications.ZalbeVia
Imports SylaTro.Communications.ZalbeVia.DataArguments
Imports SylaTro.Communications.ZalbeVia.DataCompletedEventArgs
Imports SylaTro.Communications.ZalbeVia.DataPostArguments
Imports SylaTro.Communications.ZalbeVia.HttpHelper
Imports garleDor.Abstracts
Imports garleDor.Abstracts.CommonShared
Imports garleDor.Abstracts.Order
Imports garleDor.Abstracts.OrderBase
Imports garleDor.Abstracts.OrderList
Imports garleDor.Abstracts.Quote
Imports garleDor.Abstracts.SuperSubBaseAbstract
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Data.DataContainers
Imports garleDor.Data.DataContainers.DataRouter
Imports garleDor.Data.HistQuoteDataBaseRequest
Imports garleDor.Market
Imports garleDor.OAuthSilverLight.OAuthBase
Imports garleDor.Provider
Imports garleDor.Provider.ProviderBase
Imports garleDor.Provider.Security
Imports garleDor.Security
Imports garleDor.Tools.ToolSet
Imports System.ComponentModel
Imports System.Globalization.CultureInfo
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

Namespace DataProvider
    <Serializable()> Public NotInheritable Class QuestradeDataProvider
        Inherits BrokersInternalBase
        Implements ISupportFixedDisclaimerMessage

#Region "Construction & Destruction"
        ''' <summary>
        ''' Cache from Quote to the broker's numeric symbol id. Lookups in this class go through
        ''' StringEquals on Key.symbol or through the integer value rather than dictionary key
        ''' lookup. The search branch of ProcessXML adds entries, and so does the option branch. The
        ''' not-found case removes them.
        ''' </summary>
        Private SymbolSearches As New Dictionary(Of Quote, Integer)
        ''' <summary>
        ''' Symbols that a search or option-strike match failed to resolve. GetURLBasedOnSubService
        ''' removes them case-insensitively from every later quote request, so they are not searched
        ''' again. Nothing in this class removes entries.
        ''' </summary>
        Private BADSymbolSearches As New List(Of String)
        ''' <summary>
        ''' Built on the first call to GetSupportedServicesMapping and returned unchanged
        ''' afterwards.
        ''' </summary>
        Private _SupportedServicesMapping As List(Of ProviderServicesMap)
        ''' <summary>
        ''' Host for the authorize and token endpoints only. Data requests use APIHost, which
        ''' ProcessTokens replaces with the api_server value from each token response.
        ''' </summary>
        Private LogonHost As String = "https://login.questrade.com"
        ''' <summary>
        ''' URL-encoded once here and inserted as is into both the authorize URL and the
        ''' authorization-code token URL, so the two always carry identical text.
        ''' </summary>
        Private redirect_uri As String
        ''' <summary>
        ''' Sets the provider's fixed capabilities, default API host, fees, refresh cadence and
        ''' index symbols before any token exists.
        ''' </summary>
        Public Sub New()

            RequiresSecureOAuthAccessTokenURL = True

            APIHost = "https://api01.iq.questrade.com"
            Me.redirect_uri = OAuthSilverLight.OAuthBase.UrlEncode("https://www.broker-portal.example/Pages/Administration/BrokerAuth.aspx")

            SupportsOptionsAdvancedOrders = False

            SupportsEquityOptions = False

            IsTestMode = False


            ' Tied to IsTestMode, so with IsTestMode False the normal token process runs.
            ByPassGetTokenProcess = IsTestMode

            KeyName = "Questrade"

            SkipsFirstAuthorizationProcess = True

            Me.OAuth_Consumer_Key = "YOUR_QUESTRADE_CLIENT_ID"
            Me.OAuth_Consumer_Secret = ""


            ' A periodic refresh is requested every four minutes. The token-refresh rate in
            ' MinRequestTime is derived separately from the expires_in value of the last token.
            RequiresRefreshInterval() = True
            RefreshInterval = New TimeSpan(0, 4, 0) 'Token expires every minutes

            SupportsDowSPNasdaqQuoteRequest = True

            SupportsOrderRouting = False

            ' Commission structures per asset class. The options entry differs from the equities
            ' one in its amounts and in its final flag.
            Fees.Add(Broker.EnumCommssionBasedAssetClass.Equities, New BrokerCommissionStructure(3.49D, 3.49D, 0D, 0D, False))

            Fees.Add(Broker.EnumCommssionBasedAssetClass.Options, New BrokerCommissionStructure(0.35D, 0.35D, 0D, 0D, True))


            ' Index codes for Dow, Nasdaq and S&P quotes. GetFormatedSymbol maps the Nasdaq
            ' aliases $COMPX and $COMP to "$" plus QuoteNASD.
            QuoteDJI = "DJI"
            QuoteNASD = "COMP"
            QuoteSPX = "SPX"

        End Sub

#End Region

#Region "Authorization/oAuth"

        ''' <summary>
        ''' The disclosure carries only a fixed fee-page URL. No other field of
        ''' PreTradeDisclosureInfo is set.
        ''' </summary>
        Public Overrides Function GetPreTradeDisclosureInfo() As PreTradeDisclosureInfo
            Dim disc = New PreTradeDisclosureInfo
            disc.Url = "http://www.questrade.com/pricing/exchange_ecn_fees/iq"
            Return disc
        End Function


        ''' <summary>
        ''' SignDeleteURL, SignPostURL and the one-argument SignURL differ only in the HTTP method
        ''' passed on. All of them end in the seven-argument SignURLWithhost_ with the current
        ''' APIHost.
        ''' </summary>
        Public Function SignDeleteURL(ByVal url As String) As OrderProcessParameters
            Return SignURL(url, "DELETE")
        End Function
        Public Function SignPostURL(ByVal url As String) As OrderProcessParameters
            Return SignURL(url, "POST")
        End Function

        Public Function SignURL(ByVal url As String) As OrderProcessParameters
            Return Me.SignURL(url, "GET")
        End Function
        ''' <summary>
        ''' Same as a GET through SignURL, but the caller supplies the host. GetURLBasedOnSubService
        ''' uses it to send read requests to a host other than APIHost.
        ''' </summary>
        Public Function SignURLWithhost(ByVal url As String, APIHost As String) As OrderProcessParameters
            Return SignURLWithhost_(APIHost, url, OAuth_Consumer_Key, OAuth_Consumer_Secret, OAuth_Token, OAuth_Token_Secret, "GET")
        End Function
        Public Function SignURL(ByVal url As String, ByVal HttpMethod As String) As OrderProcessParameters
            Return SignURLWithhost_(url, Me.OAuth_Consumer_Key, Me.OAuth_Consumer_Secret, Me.OAuth_Token, Me.OAuth_Token_Secret, HttpMethod)
        End Function
        Private Function SignURLWithhost_(ByVal url As String, consumer_key As String, consumer_secret As String, token As String, token_secret As String, httpmethod As String) As OrderProcessParameters
            Return SignURLWithhost_(Me.APIHost, url, consumer_key, consumer_secret, token, token_secret, httpmethod)
        End Function
        ''' <summary>
        ''' Builds request parameters without computing a signature. It sets the URL to host plus
        ''' path, an "Authorization: Bearer &lt;token&gt;" header from the current OAuth_Token, and
        ''' the HTTP method. A path of "/v1/accounts" on host H becomes "H/v1/accounts". Paths must
        ''' begin with "/" because ProcessTokens strips any trailing slash from the host.
        ''' </summary>
        Private Function SignURLWithhost_(ByVal APIHost As String, ByVal url As String, consumer_key As String, consumer_secret As String, token As String, token_secret As String, ByVal httpmethod As String) As OrderProcessParameters

            Dim newURL = String.Format(APIHost + "{0}", url)
            Dim requestUri As Uri = New Uri(newURL)

            Dim processParams As OrderProcessParameters = New OrderProcessParameters()
            ' The Uri round-trip normalises the URL, and AbsoluteUri applies escaping to
            ' characters that are not allowed in a URI.
            processParams.URL = requestUri.AbsoluteUri

            processParams.Headers.Item(Net.HttpRequestHeader.Authorization) = "Bearer " + token

            processParams.Method = httpmethod
            Return processParams
        End Function

#End Region


#Region "Proccess XML"

        ''' <summary>
        ''' Wraps the error text in a new DataRouter with the same service path and router type and
        ''' with the flag set to True. It carries the original request object over so the consumer
        ''' can match the error to its request.
        ''' </summary>
        Friend Overrides Function ProcessXMLError(ByVal e As DataPoolManager.EnumServicesSubTypes, ByVal Message As String, ByVal dr As DataRouter) As Object
            Dim RET As DataRouter
            RET = New DataRouter(dr.ServicePath, Message, dr.DataRouterType, True)
            RET.OriginalRequestObject = dr.OriginalRequestObject
            Return RET

        End Function

        ''' <summary>
        ''' Copies symbol and expiry from an element, falling back to 0 and Now when they are
        ''' missing or unreadable.
        ''' </summary>
        Private Sub processOptionChainSuperBase(x As XElement, base As OptionChainSuperBase)
            With base

                .symbol = XMLStringValue(x, "symbol", 0)
                .SetExpiration(XMLStringValue(x, "expiry", Now))

            End With
        End Sub

        Private Sub processOptionChain(x As XElement, base As OptionChain)
            processOptionChainSuperBase(x, base)
            Dim change As Decimal
            With base
                .strikePrice = XMLStringValue(x, "strike", 0)
                ' Only the exact text "Call" yields a call. Any other value, including a missing
                ' field, yields Put.
                .OptionType = If(XMLStringValue(x, "optiontype", "CALL") = "Call", OptionChain.EnumchainType.Call_, OptionChain.EnumchainType.Put)
                .ask = XMLStringValue(x, "askprice", 0)
                .bid = XMLStringValue(x, "bidprice", 0)
                .totalVolume = XMLStringValue(x, "volume", 0)
                .openInterest = XMLStringValue(x, "openinterest", 0)
                .lastTrade = XMLStringValue(x, "lastprice", 0)
                change = XMLStringValue(x, "change", 0)
                ' The previous close is derived rather than read: a last price of 5.20 with a
                ' change of 0.30 gives 4.90.
                .prevClose = .lastTrade - change

            End With
        End Sub
        ''' <summary>
        ''' Despite the name, the payload is JSON. Each service type returns its own list type. Any
        ''' exception is caught, and a malformed response yields Nothing, never a partly filled list.
        ''' </summary>
        Friend Overrides Function ProcessXML(ByVal e As DataPoolManager.EnumServicesSubTypes, ByVal XmlString As String, ByVal dr As DataRouter) As Object
            'Data router is not neceserily supplied
            Dim RET As Object
            RET = Nothing


            Try


                Dim jSON As JavaScriptSerializer = New JavaScriptSerializer()
                ' JavaScriptSerializer turns a JSON object into a string-keyed dictionary and an
                ' array into an object array. Every later obj("name") or row("name") access is a
                ' late-bound lookup that throws when the key is absent, and the outer Catch turns
                ' that into Nothing.
                Dim obj As Object = jSON.Deserialize(XmlString, GetType(Object))

                Select Case e
                    Case DataPoolManager.EnumServicesSubTypes.Charts, DataPoolManager.EnumServicesSubTypes.ChartsRequest

                        ' Chart parsing needs dr and its original request, because the chain's ID
                        ' is copied from that request.
                        Dim req = DirectCast(dr.OriginalRequestObject, garleDor.Data.HistQuoteDataBaseRequest)
                        RET = New HistoricalDataPointChain


                        Dim h As HistoricalDataPoint = New HistoricalDataPoint
                        Dim base As HistoricalDataPointChain = RET

                        ' Each candle becomes one data point in response order. The "start" text
                        ' is converted to a Date by implicit conversion.
                        For Each row In obj("candles")
                            h = New HistoricalDataPoint

                            h.Open = row("open")
                            h.Low = row("low")
                            h.Close = row("close")
                            h.High = row("high")
                            h.Volume = row("volume")
                            h.Date = row("start")
                            base.Add(h)

                        Next

                        ' The chain takes the request's ID so the consumer can pair the candles
                        ' with the chart that asked for them.
                        base.ID = req.ID

                    ' A token refresh reply is not parsed here. RET stays Nothing and is returned
                    ' as is.
                    Case DataPoolManager.EnumServicesSubTypes.Token_Refresh

                    Case DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest

                        RET = New List(Of AccountBalance)


                        Dim AccBalance As AccountBalance
                        AccBalance = New AccountBalance

                        Dim AccountID As String
                        ' The account id comes from AdditionalParameters under "ACCTID", not from
                        ' the JSON, so the caller must set that key.
                        AccountID = dr.AdditionalParameters.Item("ACCTID")

                        ' Only the first combinedBalances entry is used. An empty array throws
                        ' here, and the outer Catch returns Nothing.
                        Dim combined = CType(obj("combinedBalances"), Object())(0)
                        Dim RC As New A.AccountBalance
                        With AccBalance
                            .BrokerID = ProviderID


                            .accountID = AccountID

                            ' Four values are read from the combined balance: cash becomes
                            ' cashAvailableForInvestment, buyingPower becomes dtBalance,
                            ' marketValue becomes netAccountValue, and totalEquity becomes
                            ' totalSecuritiesMktValue. Each falls back to 0 when the value is
                            ' missing or not numeric.
                            .cashAvailableForInvestment = XMLNumericValue(combined, "cash", 0)
                            .cashAvailableForWithdrawal = RC.BuyingPower.cashavailableforwithdrawal
                            .cashBalance = RC.cashbalance
                            .dtBalance = XMLNumericValue(combined, "buyingPower", 0)

                            .fedCall = RC.fedcall
                            .marginBalance = RC.Money.marginbalance
                            .marginEquity = RC.marginmv
                            .netAccountValue = XMLNumericValue(combined, "marketValue", 0)

                            .maxAvailableForWithdrawal = RC.BuyingPower.cashavailableforwithdrawal

                            .totalLongValue = RC.Securities.totalLongValue
                            .totalShortValue = RC.Securities.totalShortValue
                            .totalSecuritiesMktValue = XMLNumericValue(combined, "totalEquity", 0)
                        End With
                        RC = Nothing

                        AccBalance.BrokerID = ProviderID
                        DirectCast(RET, List(Of AccountBalance)).Add(AccBalance)
                        AccBalance = Nothing

                        ' Returns at once with a one-element list. Only the first combined balance
                        ' is ever reported.
                        Return RET
                    Case DataPoolManager.EnumServicesSubTypes.AccountList
                        RET = New List(Of Account)
                        ' Each account's "number" becomes its accountID, and every account is
                        ' described as "Live".
                        For Each row In obj("accounts")

                            Dim val As Account

                            val = New Account

                            val.accountID = row("number")
                            val.accountDesc = "Live"
                            val.BrokerID = ProviderID
                            DirectCast(RET, List(Of Account)).Add(val)
                        Next

                    ' One expiration entry per optionChain row. Each is stamped with the request's
                    ' DataOwnerKey and symbol so the result routes back to whoever asked.
                    Case DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest
                        RET = New List(Of OptionChainExpirationDate)

                        Dim date_ As OptionChainExpirationDate
                        date_ = New OptionChainExpirationDate
                        Dim originalreq = CType(dr.OriginalRequestObject, OptionChainExpirationDateRequest)
                        For Each row In obj("optionChain")
                            date_ = New OptionChainExpirationDate
                            With date_
                                .DataOwnerKey = originalreq.DataOwnerKey
                                .SetExpiration(row("expiryDate"))
                                .symbol = originalreq.symbol
                            End With
                            DirectCast(RET, List(Of OptionChainExpirationDate)).Add(date_)
                        Next
                        date_ = Nothing


                    ' Strikes are built only when the request asks for strikes only. Otherwise an
                    ' empty list is returned.
                    Case DataPoolManager.EnumServicesSubTypes.OptionChainRequest
                        Dim originalreq = CType(dr.OriginalRequestObject, OptionChainRequest)
                        Dim chain As List(Of OptionChain)
                        chain = New List(Of OptionChain)
                        Dim expiration As Date = originalreq.GetExpiration
                        If originalreq.RequiresStrikesOnly Then

                            chain = ProcessOptionChains(obj, expiration, originalreq.symbol)

                        End If

                        Return chain
                    ' SymbolUpdate replies carry full symbol records. They refresh the prevClose
                    ' and description of quotes already in SymbolSearches.
                    Case DataPoolManager.EnumServicesSubTypes.Custom_Request_Route
                        Dim customPathID As EnumCustomRequestID = dr.CustomServicePathID

                        Select Case customPathID
                            Case EnumCustomRequestID.SymbolUpdate
                                Dim symbolid As Integer
                                RET = New List(Of Quote)

                                For Each row In obj("symbols")
                                    Dim val = New Quote
                                    val.IsDataReady = False
                                    With val
                                        'extract product id !!!
                                        symbolid = XMLNumericValue(row, "symbolId", 0)
                                        'End extract product id !!!
                                        .symbol = row("symbol")

                                        .prevClose = XMLNumericValue(row, "prevDayClosePrice", 0) 'prev close
                                        .symbolDesc = row("description")
                                        .high52 = XMLNumericValue(row, "highPrice52", 0)

                                        .low52 = XMLNumericValue(row, "lowPrice52", 0)

                                        .IsDataReady = True

                                    End With


                                    ' The temporary quote is completed from its own symbol before
                                    ' its values are copied to the cached quote.
                                    val.SetFromSymbol(val.symbol)
                                    val.ApplyFinalSettings()
                                    Try


                                        ' A symbolId with no cached entry makes FirstOrDefault
                                        ' return an empty pair whose Key is Nothing. The next line
                                        ' then throws, and the inner Catch skips that row.
                                        Dim f As Quote = SymbolSearches.FirstOrDefault(Function(o As KeyValuePair(Of Quote, Integer)) o.Value = symbolid).Key

                                        f.prevClose = val.prevClose
                                        f.symbolDesc = val.symbolDesc
                                        f = Nothing

                                    Catch ex As Exception

                                    End Try
                                Next


                        End Select

                    ' Three reply shapes share this path. The "Type" parameter that
                    ' GetURLBasedOnSubService stored on the same router picks the branch: "search"
                    ' caches ids from a prefix search, "option" caches one option id, and anything
                    ' else parses real quotes.
                    Case DataPoolManager.EnumServicesSubTypes.Quote, DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval

                        RET = New List(Of Quote)


                        Dim quoteBase As Quote
                        If dr.AdditionalParameters("Type") = "search" Then
                            Dim symbolsymbol = dr.AdditionalParameters("Symbol")
                            ' The symbols originally requested. Only search hits among these are
                            ' cached, so unrelated prefix matches are ignored.
                            Dim sent As List(Of String) = CType(dr.Data, List(Of Quote)).Select(Function(q As Quote) q.symbol).ToList

                            Dim symbolfound As Boolean
                            For Each row In obj("symbols")
                                Dim symbolis As String = row("symbol")

                                Try
                                    ' A hit is cached only once, checked by symbol text. The Catch
                                    ' skips rows whose symbolId cannot be added.
                                    If sent.Contains(symbolis) AndAlso SymbolSearches.Any(Function(qt) StringEquals(qt.Key.symbol, symbolis)) = False Then
                                        SymbolSearches.Add(New Quote(symbolis), row("symbolId"))
                                    End If
                                Catch

                                End Try

                                ' Scanning stops at the exact searched symbol, so later rows are
                                ' not cached. For a request of AAA and AAAB and hits AAAB then
                                ' AAA, both are cached and the loop ends at AAA.
                                If StringEquals(symbolis, symbolsymbol) Then
                                    symbolfound = True
                                    Exit For
                                End If
                            Next


                            ' When the searched symbol is absent from the hits, any cached entry
                            ' for it is dropped and it is blacklisted. Later quote requests then
                            ' skip it instead of searching again.
                            If Not symbolfound Then
                                SymbolSearches.Where(Function(qt) StringEquals(qt.Key.symbol, symbolsymbol)).ToList.ForEach(Sub(qt) SymbolSearches.Remove(qt.Key))
                                sent.Remove(symbolsymbol)
                                BADSymbolSearches.Add(symbolsymbol)
                            End If

                        ElseIf dr.AdditionalParameters("Type") = "option" Then
                            ' The option symbol is parsed into a Quote to get its expiry and
                            ' strike. ProcessOptionChains returns the strikes for that expiry.
                            Dim sent As String = dr.AdditionalParameters("Symbol")
                            Dim os = New Quote(sent)
                            Dim expire = os.GetExpiration
                            Dim chains = ProcessOptionChains(obj, expire, sent)

                            ' The strike must match exactly. The cached id is the call id or the
                            ' put id of that strike, chosen by the parsed option type.
                            Dim option_ As QuestradeDataOptionChain = chains.Where(Function(k) k.strikePrice = os.strikePrice).FirstOrDefault

                            If option_ Is Nothing Then
                                ' An option whose strike is absent from the chain is blacklisted
                                ' like an unknown stock symbol.
                                BADSymbolSearches.Add(sent)
                            Else
                                SymbolSearches.Add(os.Copy, If(os.OptionType = OptionChain.EnumchainType.Call_, option_.callSymbolId, option_.putSymbolId))
                            End If

                        Else

                            ' Regular quote parsing. Numeric fields fall back to 0 when they are
                            ' missing or not numeric.
                            For Each row In obj("quotes")
                                quoteBase = New Quote
                                quoteBase.IsDataReady = False
                                'extract product id !!!
                                Dim symbolid As Integer
                                symbolid = XMLNumericValue(row, "symbolId", 0)
                                'End extract product id !!!
                                With quoteBase
                                    .symbol = row("symbol")
                                    .lastTrade = XMLNumericValue(row, "lastTradePrice", 0)

                                    .totalVolume = XMLNumericValue(row, "volume", 0)

                                    .high = XMLNumericValue(row, "highPrice", 0)

                                    .low = XMLNumericValue(row, "lowPrice", 0)
                                    'grab ask and offer
                                    .bid = XMLNumericValue(row, "bidPrice", 0)
                                    .ask = XMLNumericValue(row, "askPrice", 0)

                                    .askSize = XMLNumericValue(row, "askSize", 0)
                                    .bidSize = XMLNumericValue(row, "bidSize", 0)

                                    .open = XMLNumericValue(row, "openPrice", 0)

                                    ' When the id is cached, previous close and description come
                                    ' from the cached quote, which SymbolUpdate keeps current,
                                    ' because the quote reply itself does not supply them here.
                                    ' The symbol is reset from the cached quote's symbol.
                                    If SymbolSearches.Any(Function(qt) qt.Value = symbolid) Then
                                        Dim f As Quote = SymbolSearches.First(Function(q) q.Value = symbolid).Key

                                        .prevClose = f.prevClose
                                        .symbolDesc = f.symbolDesc
                                        .SetFromSymbol(f.symbol)
                                    End If
                                    .IsDataReady = True

                                End With

                                DirectCast(RET, List(Of Quote)).Add(quoteBase)
                            Next

                        End If
                        quoteBase = Nothing

                    Case DataPoolManager.EnumServicesSubTypes.ProductLookup, DataPoolManager.EnumServicesSubTypes.ProductLookupRequest


                        ' Product lookup replies yield an empty list. GetURLBasedOnSubService
                        ' sends no request for this path.
                        RET = New List(Of ProductLookUp)

                    Case DataPoolManager.EnumServicesSubTypes.AccountPositionsRequest
                        RET = New List(Of AccountPosition)

                        Dim AccountID As String
                        AccountID = dr.AdditionalParameters.Item("ACCTID")

                        Dim c As Integer
                        Dim journal As AccountPosition
                        For Each row In obj("positions")
                            ' Each position row is mapped through FindQuote, so only symbols whose
                            ' id is already in SymbolSearches can be reported.
                            c = 1
                            journal = New AccountPosition()

                            Dim avgPrice As Decimal
                            Dim stSymbol As Quote
                            avgPrice = XMLNumericValue(row, "averageEntryPrice", 0)


                            ' A position whose symbolId is not cached has no symbol to show, so
                            ' that row is skipped and the other rows still refresh the account.
                            stSymbol = FindQuote(row("symbolId"))
                            If stSymbol Is Nothing Then Continue For

                            With journal
                                .BrokerID = ProviderID
                                .accountID = AccountID
                                .symbol = stSymbol.symbol

                                .qty = XMLNumericValue(row, "openQuantity", 0)

                                .costBasis = XMLNumericValue(row, "totalCost", 0)
                                ' Long or short is decided by the sign of openQuantity alone.
                                ' A negative value means short.
                                .longOrShort = If(CDec(XMLNumericValue(row, "openQuantity", 0)) < 0, AccountPosition.EnumLongShort.Short, AccountPosition.EnumLongShort.Long)

                                ' PricePaid and costBasis come from different fields: average
                                ' entry price and total cost.
                                .PricePaid = XMLNumericValue(row, "averageEntryPrice", 0)

                                ' Strike and expiry come from the cached quote, so an option
                                ' position inherits the option details parsed from its cached
                                ' symbol.
                                .strikePrice = stSymbol.strikePrice
                                .SetOptionExpirationDate(stSymbol.GetExpiration)


                            End With

                            ' Rows are kept only when the position validates and its cost basis is
                            ' above zero. Both conditions are evaluated because And does not
                            ' short-circuit.
                            If journal.IsValid And journal.costBasis > 0 Then


                                DirectCast(RET, List(Of AccountPosition)).Add(journal)

                            End If
                        Next

                        ' When no row survives, a single position marked for removal is returned
                        ' instead of an empty list, so the account id still reaches the consumer.
                        If DirectCast(RET, List(Of AccountPosition)).Count = 0 Then
                            journal = New AccountPosition()
                            With journal
                                .BrokerID = ProviderID
                                .accountID = AccountID
                                .MarkForRemoval()
                            End With
                            DirectCast(RET, List(Of AccountPosition)).Add(journal)
                        End If
                        journal = Nothing


                    Case DataPoolManager.EnumServicesSubTypes.OrderListRequest
                        RET = New List(Of OrderList)

                        Dim AccountID As String
                        AccountID = dr.AdditionalParameters.Item("ACCTID")
                        For Each row In obj("orders")
                            ' NextOrder maps one order. Provider and account are then stamped here
                            ' because the order JSON does not supply them in this mapping.
                            Dim orderItem As OrderList = NextOrder(row)
                            With orderItem
                                .BrokerID = ProviderID
                                .accountID = AccountID
                            End With
                            DirectCast(RET, List(Of OrderList)).Add(orderItem)
                        Next


                    Case DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel
                        Dim x As XElement = Nothing
                        Dim rt As DataRouter
                        ' The cancel result is returned as a new DataRouter that carries an
                        ' OrderList as its Data, not as a list.
                        rt = New DataRouter(dr.ServicePath, Nothing, dr.DataRouterType)
                        Dim map As OrderList = New OrderList
                        map.BrokerID = ProviderID

                        ' Status text that names an EnumOrderStatus member is parsed ignoring
                        ' case. Otherwise only "FILLED" maps to Executed and every other value
                        ' maps to Unknown.
                        If EnumIsDefined(GetType(OrderBase.EnumOrderStatus), XMLStringValue(x, "status", "Nothing")) Then
                            map.orderStatus = [Enum].Parse(GetType(OrderBase.EnumOrderStatus), XMLStringValue(x, "status", "Nothing"), True)
                        Else

                            Select Case XMLStringValue(x, "status", "Nothing").ToUpper

                                Case "FILLED"
                                    map.orderStatus = Order.EnumOrderStatus.Executed
                                Case Else
                                    map.orderStatus = Order.EnumOrderStatus.Unknown

                            End Select

                        End If

                        ' With an Unknown status the new router gets no OriginalRequestObject. Any
                        ' other status copies it from dr.
                        If map.orderStatus = Order.EnumOrderStatus.Unknown Then

                        Else
                            rt.OriginalRequestObject = dr.OriginalRequestObject
                        End If

                        map.orderId = XMLStringValue(x, "id", 0)

                        rt.Data = map

                        map = Nothing
                        x = Nothing
                        Return rt

                    Case DataPoolManager.EnumServicesSubTypes.Order_Que
                        Dim rt As DataRouter
                        rt = New DataRouter(dr.ServicePath, Nothing, dr.DataRouterType)
                        ' The router carries a copy of the submitted order, and its account id is
                        ' stamped on the parsed result below.
                        rt.OriginalRequestObject = DirectCast(dr.OriginalRequestObject, Order).Copy
                        Dim map As OrderList = New OrderList

                        ' Each row overwrites map, so the router's Data ends as the last order
                        ' that parsed. A row that throws is skipped and leaves the previous value
                        ' in place. An empty array leaves a blank OrderList.
                        For Each row In obj("orders")

                            Try

                                map = NextOrder(row)
                                map.BrokerID = ProviderID
                                map.accountID = DirectCast(rt.OriginalRequestObject, AccountBase).accountID
                            Catch


                            End Try

                        Next


                        rt.Data = map
                        map = Nothing


                        Return rt

                    Case Else
                        Return Nothing
                End Select
            Catch ex As Exception
                RET = Nothing
            End Try

            Return RET
        End Function
        Private Function EncodeParam(param As String) As String
            Return param.Replace("xmlns", "XXXXX_xmlns")
        End Function
        ''' <summary>
        ''' Reads o(Element).Value by late binding. A missing element, a Nothing value or any
        ''' exception yields DefaultValue. Numeric defaults such as 0 arrive as the string "0".
        ''' </summary>
        Private Function XMLStringValue(o As Object, ByVal Element As String, ByVal DefaultValue As String) As String
            Dim RET As String
            Try
                RET = If(o(Element) Is Nothing, DefaultValue, o(Element).Value)
            Catch ex As Exception
                RET = DefaultValue
            End Try


            Return RET
        End Function
        ''' <summary>
        ''' Returns the raw value only when IsNumeric accepts it, otherwise the default. The result
        ''' is a String, and callers rely on implicit conversion to Decimal or Integer, so "12.5"
        ''' becomes 12.5 while "abc" or a missing key becomes 0.
        ''' </summary>
        Private Function XMLNumericValue(o As Object, ByVal Element As String, ByVal DefaultValue As String) As String
            Dim RET As String
            Try
                RET = If(IsNumeric(o(Element)), o(Element), DefaultValue)
            Catch ex As Exception
                RET = DefaultValue
            End Try
            Return RET
        End Function
        ''' <summary>
        ''' Reads an XML attribute, with the default when the attribute is absent.
        ''' </summary>
        Private Function XMLAttributeValue(ByVal x As XElement, ByVal Element As String, ByVal DefaultValue As String) As String

            Return If(x.Attribute(Element) Is Nothing, DefaultValue, x.Attribute(Element).Value)

        End Function
#End Region


#Region "Query Urls"
        ''' <summary>
        ''' Minimum milliseconds between requests of each service type. Account and market data
        ''' allow 100 ms, orders and anything else 200 ms.
        ''' </summary>
        Protected Overloads Overrides Function MinRequestTime(t As DataProviderBaseExtension.EnumServicesTypes) As Integer
            Select Case t

                Case DataProviderBaseExtension.EnumServicesTypes.AccountServices,
                     DataProviderBaseExtension.EnumServicesTypes.MarketDataServices
                    Return 100

                Case DataProviderBaseExtension.EnumServicesTypes.OrderServices
                    Return 200


                Case DataProviderBaseExtension.EnumServicesTypes.Token_Refresh
                    ' Refresh fires 15 seconds before expiry: an expires_in of 1800 seconds gives
                    ' 1,800,000 − 15,000 = 1,785,000 ms.
                    Return Token_Expires_in * 1000 - 15000

                Case Else
                    Return 200
            End Select
        End Function


        ''' <summary>
        ''' Only starts the asynchronous refresh post. Success means the request was issued, and the
        ''' token itself is stored later by the DataStringCompleted handler.
        ''' </summary>
        Public Overrides Function RequestTokenRefresh() As ProviderDataResponse(Of Boolean)
            Dim _RET As ProviderDataResponse(Of Boolean)
            Try
                ProcessTokenRefreshAccessTokenAsync()

                _RET = New ProviderDataResponse(Of Boolean)(True, ProviderDataResponseStatus.EnumResponseStatus.Success)
            Catch
                _RET = New ProviderDataResponse(Of Boolean)(True, ProviderDataResponseStatus.EnumResponseStatus.Exception)
            End Try

            Return _RET


        End Function

        ''' <summary>
        ''' Produces the symbol text the API expects for a quote. Any exception yields "ERRORSYMBOL"
        ''' instead of propagating.
        ''' </summary>
        Private Function GetFormatedSymbol(sourceQuote As Quote) As String
            Dim id As String

            Try

                Select Case sourceQuote.type
                    Case Abstracts.Quote.EnumType.Option_

                        If sourceQuote.OptionIsExpired Then

                            ' Expired options get a fixed prefix in front of their stored symbol.
                            id = "OPTIONEXP" + sourceQuote.symbol
                        Else

                            id = String.Format("underlying={0}&expiration={1}-{2}-{3}&type={4}&strike={5}",
                                                       sourceQuote.optionUnderlier,
                                                       sourceQuote.expirationYear,
                                                       sourceQuote.expirationMonth,
                                                       sourceQuote.expirationDay,
                                                       sourceQuote.OptionType.ToString,
                                                        sourceQuote.strikePrice)
                            ' For live options the returned id is the quote's option symbology
                            ' text.
                            id = sourceQuote.ToOptionSymbology

                        End If
                    Case Abstracts.Quote.EnumType.Index

                        ' Indexes always get one leading "$": "COMPX" becomes "$COMPX", which the
                        ' Select below turns into "$" plus QuoteNASD.
                        id = If(sourceQuote.symbol.StartsWith("$"), sourceQuote.symbol, "$" + sourceQuote.symbol)

                        Select Case id
                            Case "$COMPX", "$COMP"
                                id = "$" + QuoteNASD
                        End Select

                    Case Else

                        id = sourceQuote.symbol
                End Select
            Catch ex As Exception
                id = "ERRORSYMBOL"

            End Try


            Return id


        End Function


        ''' <summary>
        ''' Percent-encodes a symbol or a comma-joined id list before it is placed in a query
        ''' string.
        ''' </summary>
        Private Function FormatSymbol(symbol As String) As String
            Return OAuth.OAuthBase.UrlEncode(symbol)
        End Function


        ''' <summary>
        ''' Read requests go to the current APIHost, which the last token response may have changed.
        ''' </summary>
        Public Overrides Function GetURLBasedOnSubService(dr As DataRouter) As OrderProcessParameters
            Return GetURLBasedOnSubService(dr, APIHost)
        End Function

        ''' <summary>
        ''' Maps a router to request parameters. When no path can be built, empty parameters with no
        ''' URL are returned and Services_DoWork_Thread sends nothing. Several branches also write
        ''' "Type" and "Symbol" into dr.AdditionalParameters, and ProcessXML reads these keys to
        ''' parse the reply, so both must use the same router.
        ''' </summary>
        Public Overloads Function GetURLBasedOnSubService(dr As DataRouter, HostURL As String) As OrderProcessParameters
            Dim isPostMethod = False
            Dim id As String = Nothing
            Dim ret As OrderProcessParameters
            ret = New OrderProcessParameters
            Select Case dr.ServicePath
                Case DataPoolManager.EnumServicesSubTypes.Custom_Request_Route
                    Dim customPathID As EnumCustomRequestID = CInt(dr.CustomServicePathID)
                    Select Case customPathID
                        Case EnumCustomRequestID.SymbolUpdate

                            Dim cstm = "/v1/symbols?ids={0}"


                            ' SymbolUpdate asks for every cached id at once, each listed once.
                            Dim ids As Integer() = SymbolSearches.Select(Function(s As KeyValuePair(Of Quote, Integer)) s.Value).ToList.Distinct.ToArray

                            Dim joinedIDs = String.Join(",", ids)
                            Dim fmt = FormatSymbol(joinedIDs.Replace("$", ""))


                            id = String.Format(cstm, fmt)
                            dr.AdditionalParameters.Add("Type", "symbols")


                    End Select

                Case DataPoolManager.EnumServicesSubTypes.Token_Refresh
                    id = GetTokenRefreshURL()
                Case DataPoolManager.EnumServicesSubTypes.ProductLookupRequest
                    Dim lookupRequest = CType(dr.Data, garleDor.Abstracts.ProductLookUpRequest)
                    dr.OriginalRequestObject = lookupRequest
                    id = Me.ProductLookup(lookupRequest.company, lookupRequest.Type.ToString)
                    ' Returns here with empty parameters. The lookup text is computed, but no URL
                    ' is signed, so nothing is sent for product lookups.
                    Return ret
                Case DataPoolManager.EnumServicesSubTypes.OptionChainRequest
                    Dim optionchainsreq2 = CType(dr.Data, OptionChainBase)


                    Dim optionchainreq As OptionChainRequest

                    optionchainreq = CType(dr.OriginalRequestObject, OptionChainRequest)

                    Dim optionChainSearch As KeyValuePair(Of Quote, Integer)

                    ' The options endpoint needs the underlier's numeric id. When it is not
                    ' cached, GetQuoteOrAdd is asked for the underlier and no request is built
                    ' this time; once a search has cached the id, a later request can build the
                    ' URL.
                    If SymbolSearches.Any(Function(u As KeyValuePair(Of Quote, Integer)) StringEquals(u.Key.symbol, optionchainreq.optionUnderlier)) Then
                        optionChainSearch = SymbolSearches.Where(Function(u As KeyValuePair(Of Quote, Integer)) StringEquals(u.Key.symbol, optionchainreq.optionUnderlier)).FirstOrDefault
                    End If

                    ' An uncached symbol leaves optionChainSearch as the default pair, whose Key
                    ' is Nothing.
                    If optionChainSearch.Key Is Nothing Then
                        Master.Applications.Data.GetQuoteOrAdd(optionchainreq.optionUnderlier)
                    Else
                        id = String.Format("/v1/symbols/{0}/options", optionChainSearch.Value)
                    End If

                Case DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest

                    Dim optionchainreq As OptionChainExpirationDateRequest
                    optionchainreq = CType(dr.OriginalRequestObject, OptionChainExpirationDateRequest)

                    Dim optionChainSearch As KeyValuePair(Of Quote, Integer)
                    If SymbolSearches.Any(Function(u As KeyValuePair(Of Quote, Integer)) StringEquals(u.Key.symbol, optionchainreq.optionUnderlier)) Then
                        optionChainSearch = SymbolSearches.Where(Function(u As KeyValuePair(Of Quote, Integer)) StringEquals(u.Key.symbol, optionchainreq.optionUnderlier)).FirstOrDefault
                    End If

                    If optionChainSearch.Key Is Nothing Then
                        Master.Applications.Data.GetQuoteOrAdd(optionchainreq.optionUnderlier)
                    Else
                        id = String.Format("/v1/symbols/{0}/options", optionChainSearch.Value)
                    End If


                Case DataPoolManager.EnumServicesSubTypes.Order_Que

                    ' The router's Data is indexed here and its first element is used as the
                    ' account id.
                    id = String.Format("/v1/accounts/{0}/orders", dr.Data(0))
                    isPostMethod = True

                Case DataPoolManager.EnumServicesSubTypes.AccountList

                    id = "/v1/accounts"

                Case DataPoolManager.EnumServicesSubTypes.OrderListRequest

                    ' For order lists, balances and positions, the router's Data is the account id
                    ' itself.
                    id = String.Format("/v1/accounts/{0}/orders", dr.Data)

                Case DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest

                    id = String.Format("/v1/accounts/{0}/balances", dr.Data)

                Case DataPoolManager.EnumServicesSubTypes.AccountPositionsRequest
                    id = String.Format("/v1/accounts/{0}/positions", dr.Data)

                ' Quotes are resolved in two steps. Blacklisted symbols are dropped first. If any
                ' remaining symbol lacks a cached id, only the first of them is searched, or its
                ' option chain is fetched. Only when every symbol has an id are quotes requested
                ' by id. For AAA (cached) and BBB (not cached), the first round searches BBB and a
                ' later round requests both quotes.
                Case DataPoolManager.EnumServicesSubTypes.Quote, DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval

                    Dim startIDs = CType(dr.Data, List(Of Quote)).Select(Function(q As Quote) q.symbol).ToList
                    startIDs = startIDs.Except(BADSymbolSearches, StringComparer.InvariantCultureIgnoreCase).ToList
                    Dim alternativeIDs = startIDs.Except(SymbolSearches.Select(Function(s As KeyValuePair(Of Quote, Integer)) s.Key.symbol).ToList, StringComparer.InvariantCultureIgnoreCase).ToList


                    Dim searchSymbol As String

                    If alternativeIDs.Count > 0 Then


                        searchSymbol = FormatSymbol(String.Join(",", alternativeIDs.First.ToArray).Replace("$", ""))


                        ' Option symbols cannot be found by prefix search, so their id is taken
                        ' from the underlier's option chain. That chain can only be fetched once
                        ' the underlier itself is cached.
                        If garleDor.Abstracts.Quote.IsOptionSymbology(searchSymbol) Then

                            Dim os = New Quote(searchSymbol)

                            Dim optionChainSearchResult As KeyValuePair(Of Quote, Integer)

                            If SymbolSearches.Any(Function(u As KeyValuePair(Of Quote, Integer)) StringEquals(u.Key.symbol, os.optionUnderlier)) Then
                                optionChainSearchResult = SymbolSearches.Where(Function(u As KeyValuePair(Of Quote, Integer)) StringEquals(u.Key.symbol, os.optionUnderlier)).FirstOrDefault
                            End If

                            If optionChainSearchResult.Key Is Nothing Then
                                Master.Applications.Data.GetQuoteOrAdd(os.optionUnderlier)
                            Else
                                id = String.Format("/v1/symbols/{0}/options", optionChainSearchResult.Value)
                                dr.AdditionalParameters.Add("Type", "option")
                                dr.AdditionalParameters.Add("Symbol", searchSymbol)
                            End If
                        Else
                            ' Stock and index symbols use a prefix search starting at the first
                            ' result.
                            id = String.Format("/v1/symbols/search?prefix={0}&offset=0", searchSymbol)
                            dr.AdditionalParameters.Add("Type", "search")
                            dr.AdditionalParameters.Add("Symbol", searchSymbol)
                        End If
                    Else

                        Dim cstm = "/v1/markets/quotes?ids={0}"


                        ' Builds the id list from cached entries whose symbol is in the request,
                        ' each id once.
                        Dim ids As Integer() = SymbolSearches.Where(Function(p As KeyValuePair(Of Quote, Integer)) startIDs.Contains(p.Key.symbol)) _
                                                             .Select(Function(s As KeyValuePair(Of Quote, Integer)) s.Value).ToList.Distinct.ToArray

                        Dim joinedIDs = String.Join(",", ids)
                        Dim fmt = FormatSymbol(joinedIDs.Replace("$", ""))


                        id = String.Format(cstm, fmt)
                        dr.AdditionalParameters.Add("Type", "quotes")

                    End If

                    startIDs = Nothing


                Case DataPoolManager.EnumServicesSubTypes.ChartsRequest
                    Dim r As HistQuoteDataBaseRequest
                    Dim optionChainSearch As KeyValuePair(Of Quote, Integer)
                    r = CType(dr.OriginalRequestObject, HistQuoteDataBaseRequest)

                    If SymbolSearches.Any(Function(u As KeyValuePair(Of Quote, Integer)) StringEquals(u.Key.symbol, r.Quote.symbol)) Then
                        optionChainSearch = SymbolSearches.Where(Function(u As KeyValuePair(Of Quote, Integer)) StringEquals(u.Key.symbol, r.Quote.symbol)).FirstOrDefault
                    End If

                    ' Charts also need the symbol's numeric id. Without it the quote is requested
                    ' and no chart URL is built.
                    If optionChainSearch.Key Is Nothing Then
                        Master.Applications.Data.GetQuoteOrAdd(r.Quote.symbol)
                    Else
                        ' Start and end use the sortable format with the Eastern offset of that date
                        ' appended. The request times therefore have to be Eastern times already.
                        id = String.Format("/v1/markets/candles/{0}?startTime={1}&endTime={2}&interval={3}",
                                                       optionChainSearch.Value,
                                                       FormatEasternTime(r.StartTime),
                                                       FormatEasternTime(r.EndTime),
                                                       Get_TimeInTerval(r.Interval))
                    End If

            End Select

            If id = Nothing Then
                ret = New OrderProcessParameters
            Else
                ' Posts are signed against APIHost. Gets use the host passed in.
                If isPostMethod Then
                    ret = SignPostURL(id)
                Else
                    ret = SignURLWithhost(id, HostURL)
                End If
            End If


            Return ret
        End Function


        ''' <summary>
        ''' Cancelling is a DELETE on the order's own resource, built from its account and order id.
        ''' </summary>
        Private Function GetCancelURL(o As OrderBase) As String
            'DELETE
            Return String.Format("/v1/accounts/{0}/orders/{1}", o.accountID, o.orderId)
        End Function
        Private Function GetPlaceOrderURL(o As OrderBase) As String
            Return String.Format("/v1/accounts/{0}/orders", o.accountID)

        End Function
        ''' <summary>
        ''' Orders are posted to the account's order collection, with a hand-built JSON body from
        ''' GetOrderDataString2.
        ''' </summary>
        Friend Overrides Function PlaceOrder(ByVal o As Order) As OrderProcessParameters
            Dim params As OrderProcessParameters
            params = SignPostURL(Me.GetPlaceOrderURL(o))
            params.Data = GetOrderDataString2(o)
            Return params
        End Function
        ''' <summary>
        ''' Joins pairs as key=value with "&amp;" in dictionary order and no encoding: {a:1, b:2}
        ''' gives "a=1&amp;b=2". An empty dictionary gives Nothing.
        ''' </summary>
        Private Function CodifyDictionary(fields As Dictionary(Of String, String)) As String
            Dim RET As String = Nothing
            Dim str As String = Nothing
            For Each pair As KeyValuePair(Of String, String) In fields

                str = pair.Key + "=" + pair.Value
                If RET = Nothing Then

                    RET += str
                Else
                    RET += "&" + str
                End If
            Next
            Return RET

        End Function
        Private Function GetOrderDataString(o As Order) As String


            Dim orderFields As Dictionary(Of String, String)
            orderFields = GetOrderFields(o)

            Dim SB As Text.StringBuilder
            SB = New Text.StringBuilder
            Dim legs As Dictionary(Of String, String)
            legs = New Dictionary(Of String, String)

            Dim ctr As Integer = 0

            orderFields = FilterDictionary(orderFields, "class,symbol,duration,type" + If(o.IsMarketPriceType, "", ",price"))


            SB.Append(CodifyDictionary(orderFields))

            For Each child As Order In o.Orders

                legs = FilterDictionary(GetOrderFields(child), "side,quantity,option_symbol")
                ' Each leg's keys get the leg index, so "side=buy&quantity=1" for the first leg
                ' becomes "side[0]=buy&quantity[0]=1".
                SB.Append("&" + CodifyDictionary(legs).Replace("=", String.Format("[{0}]=", ctr)))
                ctr = ctr + 1

            Next


            Return SB.ToString

        End Function

        Private Function GetOrderComboString(o As Order) As String
            Return CodifyDictionary(GetOrderFields(o))


        End Function


        ''' <summary>
        ''' Builds the order's field map in insertion order, and GetOrderDataString2 writes it as
        ''' JSON in that order. symbolId comes from SymbolSearches and is 0 when the symbol is not
        ''' cached. Limit and stop prices are added only for order types that use them.
        ''' </summary>
        Private Function GetOrderFields(o As Order) As Dictionary(Of String, String)
            Dim RET As Dictionary(Of String, String)
            RET = New Dictionary(Of String, String)



            RET.Add("symbolId", GetSymbolId(o.Quote.symbol))

            RET.Add("quantity", o.orderedQuantity)

            If o.IsLimitPriceType Then RET.Add("limitPrice", o.limitPrice)

            If o.IsStopPriceType Then RET.Add("stopPrice", o.stopPrice)
            ' Lower-cased so that FormatJsonValue writes a bare JSON true or false instead of a
            ' quoted string.
            RET.Add("isAllOrNone", o.allOrNone.ToString.ToLower)


            RET.Add("orderType", Get_OrderPriceType(o.priceType))
            RET.Add("timeInForce", Get_OrderTerm(o.orderTerm))


            RET.Add("action", Get_OrderAction(o.orderAction))


            ' Both routes get the same value, and Get_OrderRoutingDestination returns "Auto" for
            ' every destination, so both are always "AUTO".
            RET.Add("primaryRoute", Get_OrderRoutingDestination(o.routingDestination).ToUpper)
            RET.Add("secondaryRoute", Get_OrderRoutingDestination(o.routingDestination).ToUpper)

            Return RET
        End Function
        Friend Overrides Function CancelOrder(ByVal o As OrderBase) As OrderProcessParameters
            Return SignDeleteURL(Me.GetCancelURL(o))
        End Function
#End Region


#Region "Services"

        ''' <summary>
        ''' Worker for one router. e.Cancel starts True and turns False only when a non-empty reply
        ''' is handed to ProcessBrokerResponse, so a missing URL, an empty reply or any exception
        ''' leaves the work cancelled. Every failure is swallowed here.
        ''' </summary>
        Public Overrides Sub Services_DoWork_Thread(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

            Dim dr As DataRouter
            dr = e.Argument
            Dim myServicePath As DataPoolManager.EnumServicesSubTypes

            myServicePath = dr.ServicePath
            e.Cancel = True

            Dim Result As String


            Result = Nothing
            ' This local synchronous client hides the WithEvents webClient field, so token events
            ' are not raised by these requests.
            Dim webClient As HttpHelperSync
            webClient = New HttpHelperSync

            Try

                Dim headers As WebHeaderCollection
                headers = New WebHeaderCollection

                Dim processParams As OrderProcessParameters
                processParams = Nothing

                ' Reads go out as GETs through GetURLBasedOnSubService. Placing and cancelling
                ' orders and token refresh take the posting branch instead.
                If Not myServicePath = DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel AndAlso
                    Not myServicePath = DataPoolManager.EnumServicesSubTypes.Order_Que AndAlso
                   Not myServicePath = DataPoolManager.EnumServicesSubTypes.Token_Refresh Then

                    Try
                        dr.DataRouterType = EnumDataRouterType.CallBack
                        processParams = GetURLBasedOnSubService(dr)

                        If processParams IsNot Nothing Then

                            ' No URL means nothing is sent. Result stays Nothing, and the work
                            ' ends cancelled.
                            If processParams.URL = Nothing Then

                            Else

                                Dim response As DataCompletedEventArgs

                                ' The bearer header built by SignURLWithhost_ travels in
                                ' processParams.Headers.
                                response = webClient.GetStringSyncUsingRequest(New Uri(processParams.URL), Nothing, processParams.Headers)
                                If Not response Is Nothing Then Result = response.Result
                                response = Nothing

                            End If
                        End If
                    Catch ex As Exception


                    End Try

                Else

                    dr.DataRouterType = EnumDataRouterType.Postback

                    Select Case myServicePath
                        Case DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel
                            ' Cancelling refreshes the order's quote from the data manager before
                            ' the DELETE parameters are built.
                            Dim ord As OrderBase = CType(dr.Data, OrderBase)

                            ord.Quote.CopyFrom(Master.DataManager.GetQuoteOrAdd(ord.Quote))

                            processParams = CancelOrder(ord)


                            ord = Nothing
                        Case DataPoolManager.EnumServicesSubTypes.Order_Que
                            Dim ord As Order = CType(dr.Data, Order)

                            ' Placing refreshes the quote only when the order asks for a current
                            ' one.
                            If ord.RequiresCurrentQuote Then _
                                ord.Quote.CopyFrom(Master.DataManager.GetQuoteOrAdd(ord.Quote))

                            processParams = PlaceOrder(ord)
                            ord = Nothing


                        ' A refresh runs on the asynchronous token client. The method returns
                        ' without a reply, so e.Cancel stays True and the result comes through
                        ' DataStringCompleted.
                        Case DataPoolManager.EnumServicesSubTypes.Token_Refresh
                            ProcessTokenRefreshAccessTokenAsync()
                            webClient.Dispose()
                            Return

                    End Select

                    If processParams IsNot Nothing Then


                        If processParams.URL = Nothing Then
                        Else
                            Dim accessTokenRequest As DataPostArguments

                            accessTokenRequest = New DataPostArguments

                            With accessTokenRequest

                                ' A query string is moved into the body: "H/path?a=1" posts to
                                ' "H/path" with body "a=1". An explicit body from the parameters,
                                ' such as the order JSON, replaces it.
                                .URL = If(processParams.URL.Contains("?"), New Uri(processParams.URL.Split(CChar("?"))(0)), New Uri(processParams.URL))

                                If processParams.URL.Contains("?") Then .Data = processParams.URL.Split(CChar("?"))(1)

                                If Not processParams.Data = Nothing Then
                                    .Data = processParams.Data
                                End If

                                .HttpMethod = processParams.Method
                                .Header = processParams.Headers
                                .ContentType = "application/x-www-form-urlencoded"
                                .UseWebclient = False


                                Dim response As DataCompletedEventArgs

                                response = webClient.UploadStringSync(accessTokenRequest)

                                .Header = Nothing

                                processParams.Headers.Clear()

                                If Not response Is Nothing Then Result = response.Result

                                accessTokenRequest = Nothing
                                response = Nothing
                            End With

                        End If
                    End If

                End If


                processParams = Nothing
                webClient.Dispose()

                Try
                    ' Only a non-empty reply is processed. Exceptions thrown while processing are
                    ' swallowed, but e.Cancel has already been set to False.
                    If Not Result = Nothing Then
                        e.Cancel = False
                        ProcessBrokerResponse(e, Result, dr, myServicePath)
                    End If
                Catch ex As Exception

                End Try

            Catch ex As Exception

            End Try

            Result = Nothing
            dr = Nothing
            webClient = Nothing

        End Sub


#End Region

#Region "Tools"


        ''' <summary>
        ''' Fills an object from an XML element. Any exception is ignored and the object is returned
        ''' as far as it got.
        ''' </summary>
        Private Function LoadKnownFields(e As XElement, dr As DataPoolManager.EnumServicesSubTypes, o As BaseAbstract) As BaseAbstract
            Try

                o.LoadChildren(e)


            Catch

            End Try

            Return o
        End Function
        ''' <summary>
        ''' Creates one object from an XML element for the given service type. Types not listed
        ''' return Nothing.
        ''' </summary>
        Private Function GetObject(e As XElement, dr As DataPoolManager.EnumServicesSubTypes, o As BaseAbstract) As Object


            Select Case dr


                Case DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest

                    Dim loadedExpiration As OptionChainExpirationDate

                    loadedExpiration = LoadKnownFields(e, dr, New OptionChainExpirationDate)


                    Try
                        ' Symbol, temp flag and owner key are copied from the request when o is an
                        ' expiration-date request. When the cast fails they stay unset.
                        Dim req = CType(o, OptionChainExpirationDateRequest)

                        loadedExpiration.symbol = req.symbol
                        loadedExpiration.IsTempData = req.IsTempData
                        loadedExpiration.DataOwnerKey = req.DataOwnerKey
                        req = Nothing
                    Catch
                    End Try


                    Return loadedExpiration


                Case DataPoolManager.EnumServicesSubTypes.ProductLookupRequest


                    Return LoadKnownFields(e, dr, New garleDor.Abstracts.ProductLookUp)


                Case DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest

                    Return LoadKnownFields(e, dr, New AccountBalance)

                Case DataPoolManager.EnumServicesSubTypes.AccountList

                    Return LoadKnownFields(e, dr, New Account)


                Case DataPoolManager.EnumServicesSubTypes.AccountPositionsRequest
                    Dim loadedPosition As AccountPosition
                    loadedPosition = LoadKnownFields(e, dr, New AccountPosition)


                    Try
                        loadedPosition.LoadChildren(e.Element("productId"))

                    Catch

                    End Try


                    Return loadedPosition

                Case DataPoolManager.EnumServicesSubTypes.Quote, DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval
                    'status=400, message="Invalid Symbol" 

                    Dim loadedQuote As Quote
                    loadedQuote = New Quote

                    Try

                        ' An error element reading "Invalid Symbol" marks the quote for removal.
                        ' Such a quote skips the "all" values but still loads product and date.
                        loadedQuote.MarkedForRemoval = e.ToString.Contains("<errorMessage>Invalid Symbol</errorMessage>")
                        With loadedQuote
                            If Not .MarkedForRemoval Then

                                .LoadChildren(e.Element("all"))
                            End If

                            .LoadChildren(e.Element("product"))
                            .Load(e.Element("dateTime"))

                        End With
                    Catch ex As Exception

                    End Try


                    Return loadedQuote
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Both maps to "CALL_AND_PUT". Every other chain type is sent as its enum name.
        ''' </summary>
        Private Function Get_OptionChainType(chainType As OptionChain.EnumchainType) As String

            Dim RET As String
            Select Case chainType

                Case OptionChain.EnumchainType.Both

                    RET = "CALL_AND_PUT"
                Case Else

                    RET = chainType.ToString


            End Select

            Return RET


        End Function
        ''' <summary>
        ''' Built once: the base mapping plus three maps, for the custom SymbolUpdate, market-data
        ''' quotes and token refresh. The rates are read from MinRequestTime when the list is built,
        ''' so a later token with a different expires_in does not change the stored refresh rate.
        ''' </summary>
        Public Overrides Function GetSupportedServicesMapping() As List(Of ProviderServicesMap)
            If _SupportedServicesMapping Is Nothing Then

                _SupportedServicesMapping = MyBase.GetSupportedServicesMapping()
                Dim servicesMap As ProviderServicesMap


                servicesMap = New ProviderServicesMap


                With servicesMap
                    ' The detail key is the text "1", the integer value of SymbolUpdate, which
                    ' RequestCustomService converts back with CInt.
                    .Services.Add(New CustomProviderServicesMapDetail(CInt(EnumCustomRequestID.SymbolUpdate).ToString, EnumCustomRequestID.SymbolUpdate))

                    .Services.Last.RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.AccountServices))


                    .RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.AccountServices))

                    ' The minimum is 1 ms and the rate cannot be edited, so the limits set here
                    ' stay in force.
                    .RateLimitMin = New TimeSpan(0, 0, 0, 0, 1)

                    .RateLimitIsEditable = False


                End With
                _SupportedServicesMapping.Add(servicesMap)


                servicesMap = New ProviderServicesMap

                With servicesMap
                    .Services.Add(New ProviderServicesMapDetail(ProviderBase.EnumProviderServices.MarketDataQuote))

                    .Services.Last.RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.MarketDataServices))


                    .RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.MarketDataServices))

                    .RateLimitMin = New TimeSpan(0, 0, 0, 0, 1)

                    .RateLimitIsEditable = False


                End With
                _SupportedServicesMapping.Add(servicesMap)


                servicesMap = New ProviderServicesMap


                With servicesMap
                    .Services.Add(New ProviderServicesMapDetail(ProviderBase.EnumProviderServices.Token_Refresh))

                    .RateLimit = TimeSpan.FromMilliseconds(MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.Token_Refresh))

                    .RateLimitIsEditable = False


                End With
                _SupportedServicesMapping.Add(servicesMap)

            End If
            Return _SupportedServicesMapping

        End Function
#End Region

#Region "Services Tokens"
        ''' <summary>
        ''' The key must be numeric text, because CInt throws otherwise. SymbolUpdate runs the
        ''' worker synchronously on the calling thread with no sender. Every call, including one
        ''' with an unknown key, reports success.
        ''' </summary>
        Public Overrides Function RequestCustomService(CustomServiceKey As String) As ProviderDataResponse(Of Boolean)

            Select Case CInt(CustomServiceKey)
                Case EnumCustomRequestID.SymbolUpdate
                    Dim rout As DataRouter
                    rout = New DataRouter(DataPoolManager.EnumServicesSubTypes.Custom_Request_Route)
                    rout.CustomServicePathID = CustomServiceKey
                    Me.Services_DoWork_Thread(Nothing, New System.ComponentModel.DoWorkEventArgs(rout))
            End Select

            Return New ProviderDataResponse(Of Boolean)(True, ProviderDataResponseStatus.EnumResponseStatus.Success)


        End Function

        ''' <summary>
        ''' Keeps only entries whose key appears in the comma list, matched exactly: {a:1, b:2, c:3}
        ''' with "a,c" gives {a:1, c:3}.
        ''' </summary>
        Private Function FilterDictionary(j As Dictionary(Of String, String), v As String) As Dictionary(Of String, String)
            Dim RET As Dictionary(Of String, String)

            RET = New Dictionary(Of String, String)

            For Each j1 As KeyValuePair(Of String, String) In j
                If v.Split(",").Contains(j1.Key) Then
                    RET.Add(j1.Key, j1.Value)
                End If
            Next

            Return RET

        End Function
#End Region

#Region "Authorization/oAuth"
        ''' <summary>
        ''' A new info object is created on each read, identified by the broker-type constant.
        ''' </summary>
        Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo

            Get
                Dim addin As New AddinClassInfo()
                addin.Title = "Questrade"

                addin.UniqueGUID = Constants.EnumBrokerType.Questrade

                Return addin

            End Get
        End Property

        ''' <summary>
        ''' Declares OAuth 2 as the authentication method, with a new object on each read.
        ''' </summary>
        Public Overrides ReadOnly Property Authentication() As AuthenticationInfo

            Get
                Dim auth As New Authentication_OAuthV2()
                auth.AuthenticationMethod = AuthenticationInfo.EnumAuthenticationMethod.OAuthV2
                Return auth

            End Get
        End Property

        Public Function GetTokenRefreshURL() As String
            Return GetTokenRefreshURL(Me.Refresh_Token)
        End Function

        ''' <summary>
        ''' The refresh token is inserted without encoding. ProcessAccessTokenAsync later moves the
        ''' query part into a form body.
        ''' </summary>
        Public Function GetTokenRefreshURL(RefreshToken As String) As String
            Return LogonHost + String.Format("/oauth2/token?grant_type=refresh_token&refresh_token={0}", RefreshToken)
        End Function

        ''' <summary>
        ''' Authorization-code exchange. The client id, the verifier as code and the redirect URI go
        ''' in the query. Secret, request token and token secret are not part of this URL.
        ''' </summary>
        Public Overrides Function GetAccessTokenURL(oauth_consumer_key As String, oauth_consumer_secret As String, oauth_request_token As String, oauth_token_secret As String, oauth_verifier As String) As String
            Return LogonHost + String.Format("/oauth2/token?grant_type=authorization_code&client_id={0}&code={1}&redirect_uri={2}", oauth_consumer_key, oauth_verifier, redirect_uri)
        End Function

        ''' <summary>
        ''' The request-token step is the browser authorization URL itself, with no separate
        ''' request-token call.
        ''' </summary>
        Public Overrides Function GetRequestTokenURL(oauth_consumer_key As String, oauth_consumer_secret As String) As String
            Return GetAccessTokenRedirectURL(oauth_consumer_key, oauth_consumer_secret)
        End Function

        Public Overrides Function GetAccessTokenRedirectURL(oauth_consumer_key As String, request_token As String) As String
            Return LogonHost + String.Format("/oauth2/authorize?client_id={0}&response_type=code&redirect_uri={1}", oauth_consumer_key, redirect_uri)
        End Function


        ''' <summary>
        ''' Asynchronous client for token requests only. It is excluded from serialization, and its
        ''' DataStringCompleted event is handled by webserviceTokenAccess_DataStringCompleted.
        ''' </summary>
        <NonSerialized()> Private WithEvents webClient As New SylaTro.Communications.ZalbeVia.HttpHelper
        Public Sub ProcessTokenRefreshAccessTokenAsync()
            ProcessAccessTokenAsync(EnumProcessPhase.RequestRefreshToken)
        End Sub


        Public Overrides Sub GetAccessTokenAsync()
            ProcessAccessTokenAsync(EnumProcessPhase.RequestAccessToken)
        End Sub
        ''' <summary>
        ''' Posts a token request asynchronously. The URL's query becomes the form body:
        ''' ".../oauth2/token?grant_type=refresh_token&amp;refresh_token=R" posts
        ''' "grant_type=refresh_token&amp;refresh_token=R" to ".../oauth2/token". Any other phase
        ''' leaves tokenUrl Nothing, and the Split throws.
        ''' </summary>
        Public Sub ProcessAccessTokenAsync(t As EnumProcessPhase)

            Dim tokenUrl As String
            tokenUrl = Nothing


            Select Case t

                Case EnumProcessPhase.RequestAccessToken
                    tokenUrl = GetAccessTokenURL(Me.OAuth_Consumer_Key,
                                         Me.OAuth_Consumer_Secret,
                                         Me.OAuth_Token,
                                         Me.OAuth_Token_Secret,
                                         Me.OAuth_Verifier)

                Case EnumProcessPhase.RequestRefreshToken
                    tokenUrl = GetTokenRefreshURL()
            End Select


            Dim accessTokenRequest As DataPostArguments

            accessTokenRequest = New DataPostArguments

            Dim ASCIIConsumerToken = System.Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes(Me.OAuth_Consumer_Key))

            With accessTokenRequest

                .URL = New Uri(tokenUrl.Split("?")(0))
                .Data = tokenUrl.Split("?")(1)

                .ContentType = "application/x-www-form-urlencoded"
                .UseWebclient = False


                ' The phase rides along as the request state and comes back as e.UserState, which
                ' tells the completion handler whether this was an access or a refresh request.
                .State = CInt(t)

            End With


            Me.webClient.UploadStringAsync(accessTokenRequest)


        End Sub
        ''' <summary>
        ''' Both access-token phases and the refresh phase go to ProcessTokens. The "Token is
        ''' invalid." box appears for an unrecognised phase, or when an access-token phase throws
        ''' after hasSuccess is set. A failed refresh never shows it.
        ''' </summary>
        Private Sub webserviceTokenAccess_DataStringCompleted(sender As Object, e As DataCompletedEventArgs) Handles webClient.DataStringCompleted


            Dim hasSuccess As Boolean : Dim hasfailure As Boolean

            Try
                Dim t As EnumProcessPhase
                t = CInt(e.UserState)

                Select Case t


                    Case EnumProcessPhase.RequestTokens, EnumProcessPhase.RequestAccessToken
                        hasSuccess = True
                        ProcessTokens(e.Result, t)
                    Case EnumProcessPhase.RequestRefreshToken
                        ProcessTokens(e.Result, t)
                    Case Else
                        hasSuccess = True : hasfailure = True

                End Select


            Catch
                hasfailure = True
            End Try

            If hasSuccess And hasfailure Then System.Windows.MessageBox.Show("Token is invalid.")


        End Sub
        ''' <summary>
        ''' Cancels the base class's pending work and any in-flight token request on the
        ''' asynchronous client.
        ''' </summary>
        Public Overrides Sub CancelPendingRequest()
            MyBase.CancelPendingRequest()
            Me.webClient.InnerClient.CancelAsync()
        End Sub
        ''' <summary>
        ''' Stores a token reply. A reply containing "access_token" sets the token, API host,
        ''' expiry, refresh token and type in that order. A missing field throws part-way, leaving
        ''' earlier fields updated and adding "Bad token request". Only non-refresh phases notify
        ''' completion, so refreshes update silently.
        ''' </summary>
        Public Sub ProcessTokens(s As String, p As EnumProcessPhase)
            Me.Errors.Clear()

            Try

                Dim jSON As JavaScriptSerializer = New JavaScriptSerializer()
                Dim obj As Object = jSON.Deserialize(s, GetType(Object))

                If Not s = Nothing AndAlso s.Contains("access_token") Then
                    OAuth_Token = obj("access_token")
                    Me.APIHost = obj("api_server")

                    Token_Expires_in = obj("expires_in")
                    Me.Refresh_Token = obj("refresh_token")
                    Me.Token_Type = obj("token_type")

                    ' A trailing slash is removed so that API paths, which all start with "/",
                    ' join without a double slash.
                    If Me.APIHost.EndsWith("/") Then Me.APIHost = Me.APIHost.Substring(0, Me.APIHost.Length - 1)
                Else
                    Me.Errors.Add("Bad token request")
                End If
            Catch


                Me.Errors.Add("Bad token request")
            End Try


            If Not p = EnumProcessPhase.RequestRefreshToken Then
                NotifyProcessTokensComplete(Not Me.Errors.HasErrors)
            End If


        End Sub


#End Region

#Region "processing"

        ''' <summary>
        ''' Maps bar intervals to the candle interval names. ThirtyMinutes is sent as "HalfHour",
        ''' and any unlisted interval falls back to "OneMinute".
        ''' </summary>
        Private Function Get_TimeInTerval(tf As HistQuoteDataBaseRequest.EnumBarInterval) As String
            Select Case tf


                Case HistQuoteDataBaseRequest.EnumBarInterval.OneMinute
                    Return "OneMinute"

                Case HistQuoteDataBaseRequest.EnumBarInterval.ThreeMinutes
                    Return "ThreeMinutes"

                Case HistQuoteDataBaseRequest.EnumBarInterval.FiveMinutes

                    Return "FiveMinutes"

                Case HistQuoteDataBaseRequest.EnumBarInterval.FifteenMinutes
                    Return "FifteenMinutes"
                Case HistQuoteDataBaseRequest.EnumBarInterval.ThirtyMinutes
                    Return "HalfHour"
                Case HistQuoteDataBaseRequest.EnumBarInterval.OneHour
                    Return "OneHour"
                Case HistQuoteDataBaseRequest.EnumBarInterval.OneDay
                    Return "OneDay"

            End Select
            Return "OneMinute"
        End Function

        ''' <summary>
        ''' Treats the time as Eastern wall-clock time and appends that zone's offset for the date,
        ''' giving a winter time a -05:00 suffix and a summer time -04:00. The lookup uses the
        ''' Windows zone id and throws where that id is unknown.
        ''' </summary>
        Private Function FormatEasternTime(t As Date) As String
            Dim d As Date = DateTime.SpecifyKind(t, DateTimeKind.Unspecified)
            Dim offset As TimeSpan = TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time").GetUtcOffset(d)
            Return New DateTimeOffset(d, offset).ToString("yyyy'-'MM'-'dd'T'HH':'mm':'sszzz", InvariantCulture)
        End Function

        ''' <summary>
        ''' Picks the first optionChain row whose expiry equals expirationMatch exactly and flattens
        ''' every root's strikes into one list. The first root to list a strike wins: roots with
        ''' strikes 10, 15 and 15, 20 give 10 and 15 from the first root and 20 from the second. No
        ''' matching expiry gives an empty list.
        ''' </summary>
        Private Function ProcessOptionChains(obj As Object, expirationMatch As Date, symbol As String) As List(Of OptionChain)

            Dim RET As List(Of OptionChain)

            RET = New List(Of OptionChain)


            Dim optiondata As QuestradeDataOptionChain = New QuestradeDataOptionChain
            Dim strikes As List(Of Decimal) = New List(Of Decimal)


            For Each row In obj("optionChain")

                ' The expiry text is converted to a DateTime and must equal the requested date
                ' including its time part.
                If DateTime.Compare(CType(row("expiryDate"), DateTime), expirationMatch) = 0 Then

                    For Each chainPerRoot In CType(row("chainPerRoot"), Object)
                        For Each bd In CType(chainPerRoot("chainPerStrikePrice"), Object)
                            optiondata = New QuestradeDataOptionChain
                            optiondata.strikePrice = bd("strikePrice")
                            If Not strikes.Contains(optiondata.strikePrice) Then
                                With optiondata
                                    .SetExpiration(expirationMatch)
                                    .symbol = symbol
                                    ' Each entry holds both the call and the put id of its strike.
                                    ' Callers pick one by option type.
                                    .OptionType = OptionChain.EnumchainType.Both
                                    .callSymbolId = bd("callSymbolId")
                                    .putSymbolId = bd("putSymbolId")
                                End With

                                strikes.Add(optiondata.strikePrice)
                                RET.Add(optiondata)
                            End If
                        Next
                    Next
                    ' Only the first matching expiry is used.
                    Exit For
                End If
            Next


            Return RET
        End Function

#End Region


#Region "Parsing"


        ''' <summary>
        ''' An uncached symbol makes FirstOrDefault return an empty pair whose Value is 0, so the
        ''' order is sent with symbolId 0.
        ''' </summary>
        Private Function GetSymbolId(symbol As String) As Integer
            Dim RET As Integer
            Try
                RET = SymbolSearches.Where(Function(q As KeyValuePair(Of Quote, Integer)) StringEquals(q.Key.symbol, symbol)).FirstOrDefault.Value
            Catch ex As Exception
                RET = 0
            End Try
            Return RET

        End Function


        ''' <summary>
        ''' Unlisted price types are sent as "Market".
        ''' </summary>
        Private Function Get_OrderPriceType(priceType As EnumPriceType) As String

            Select Case priceType
                Case OrderBase.EnumPriceType.Limit
                    Return "Limit"

                Case OrderBase.EnumPriceType.Market
                    Return "Market"

                Case OrderBase.EnumPriceType.[Stop]
                    Return "Stop"

                Case OrderBase.EnumPriceType.StopLimit
                    Return "StopLimit"


            End Select

            Return "Market"
        End Function


        ''' <summary>
        ''' Buy, BuyToOpen and BuyToCover all map to "Buy", and the three sell variants to "Sell".
        ''' An unlisted action returns Nothing, which GetOrderDataString2 writes as an empty JSON
        ''' string.
        ''' </summary>
        Private Function Get_OrderAction(orderAction As OrderBase.enumOrderAction) As String

            Select Case orderAction


                Case OrderBase.enumOrderAction.Buy,
                         OrderBase.enumOrderAction.BuyToOpen,
                        OrderBase.enumOrderAction.BuyToCover

                    Return "Buy"

                Case OrderBase.enumOrderAction.SellToOpen,
                       OrderBase.enumOrderAction.Sell,
                    OrderBase.enumOrderAction.SellToClose

                    Return "Sell"

                Case OrderBase.enumOrderAction.SellShort
                    Return "Short"


                Case OrderBase.enumOrderAction.Cov
                    Return "Cov"
            End Select

            Return Nothing
        End Function
        Private Function Get_OrderRoutingDestination(enm As OrderBase.EnumRoutingDestination) As String
            Return "Auto"
        End Function
        ''' <summary>
        ''' Writes the field map as a one-line JSON object by hand: symbolId 12 and isAllOrNone
        ''' "false" give { "symbolId":12,"isAllOrNone":false }, with further pairs joined by commas.
        ''' </summary>
        Private Function GetOrderDataString2(o As Order) As String


            Dim orderFields As Dictionary(Of String, String)
            orderFields = GetOrderFields(o)


            Dim RET As String
            RET = Nothing
            Dim s As String
            For Each child As KeyValuePair(Of String, String) In orderFields

                s = String.Format("{0}:{1}", FormatJsonValue(child.Key), FormatJsonValue(child.Value))

                If RET = Nothing Then
                    RET = s
                Else
                    RET = RET + "," + s
                End If

            Next

            RET = "{ " + RET + " }"
            Return RET

        End Function
        ''' <summary>
        ''' Unlisted terms are sent as "GoodTillCanceled". ParseOrderTerm below maps the same names
        ''' back and uses the same fallback.
        ''' </summary>
        Private Function Get_OrderTerm(ot As EnumOrderTerm) As String
            Select Case ot
                Case OrderBase.EnumOrderTerm.GoodTillExtendedDay
                    Return "GoodTillExtendedDay"

                Case OrderBase.EnumOrderTerm.Day
                    Return "Day"

                Case OrderBase.EnumOrderTerm.FillOrKill
                    Return "FillOrKill"


                Case OrderBase.EnumOrderTerm.ImmediateOrCancel
                    Return "ImmediateOrCancel"


                Case Else
                    Return "GoodTillCanceled"
            End Select

        End Function
        Private Function ParseOrderTerm(s As String) As OrderBase.EnumOrderTerm
            Select Case s

                Case "GoodTillExtendedDay"

                    Return OrderBase.EnumOrderTerm.GoodTillExtendedDay
                Case "Day"

                    Return OrderBase.EnumOrderTerm.Day
                Case "FillOrKill"
                    Return OrderBase.EnumOrderTerm.FillOrKill
                Case "ImmediateOrCancel"
                    Return OrderBase.EnumOrderTerm.ImmediateOrCancel
                Case "GoodTillCanceled"
                    Return OrderBase.EnumOrderTerm.GoodTillCanceled
            End Select
            Return OrderBase.EnumOrderTerm.GoodTillCanceled
        End Function
        ''' <summary>
        ''' Numbers and the literals "true" and "false" are written bare. Everything else is wrapped
        ''' in double quotes, so "AUTO" becomes "\"AUTO\"".
        ''' </summary>
        Private Function FormatJsonValue(j As String) As String
            If IsNumeric(j) OrElse j = True.ToString.ToLower OrElse j = False.ToString.ToLower Then
                Return j
            Else
                Return """" + j + """"
            End If

        End Function

        ''' <summary>
        ''' Maps an id back to its cached symbol. An unknown id gives an empty pair, and reading its
        ''' symbol throws, so the Catch returns Nothing.
        ''' </summary>
        Private Function FindProductID(symbol As Integer) As String
            Dim RET As String
            Try
                RET = SymbolSearches.FirstOrDefault(Function(o As KeyValuePair(Of Quote, Integer)) o.Value = symbol).Key.symbol
            Catch ex As Exception
                RET = Nothing
            End Try
            Return RET

        End Function

        ''' <summary>
        ''' An unknown id returns the empty pair's Key, which is Nothing, without throwing.
        ''' </summary>
        Private Function FindQuote(symbol As Integer) As Quote

            Dim qt As Quote
            Try
                qt = SymbolSearches.FirstOrDefault(Function(o As KeyValuePair(Of Quote, Integer)) o.Value = symbol).Key
            Catch ex As Exception
                qt = Nothing
            End Try

            Return qt
        End Function

        ''' <summary>
        ''' Several broker states collapse together. Failed and Rejected become Rejected, and
        ''' Stopped becomes Cancelled. Accepted, Triggered and Activated become Open.
        ''' ReplacePending, Suspended, PendingRiskReview and ContingentOrder become Edited. An
        ''' unlisted state gives Nothing.
        ''' </summary>
        Private Function GetOrderStatus(status As String) As OrderBase.EnumOrderStatus

            Select Case status
                Case "Failed"
                    Return OrderBase.EnumOrderStatus.Rejected
                Case "Pending"
                    Return OrderBase.EnumOrderStatus.Pending
                Case "Accepted"
                    Return OrderBase.EnumOrderStatus.Open

                Case "Rejected"
                    Return OrderBase.EnumOrderStatus.Rejected

                Case "CancelPending"
                    Return OrderBase.EnumOrderStatus.AwaitingCancellation
                Case "Canceled"
                    Return OrderBase.EnumOrderStatus.Cancelled
                Case "PartialCanceled"
                    Return OrderBase.EnumOrderStatus.PartialCanceled
                Case "Partial"
                    Return OrderBase.EnumOrderStatus.PartialExecuted ' PartialFills
                Case "Executed"
                    Return OrderBase.EnumOrderStatus.Executed

                Case "ReplacePending"
                    Return OrderBase.EnumOrderStatus.Edited

                Case "Replaced"
                    Return OrderBase.EnumOrderStatus.Replaced

                Case "Stopped"
                    Return OrderBase.EnumOrderStatus.Cancelled

                Case "Suspended"
                    Return OrderBase.EnumOrderStatus.Edited

                Case "Expired"
                    Return OrderBase.EnumOrderStatus.Expired

                Case "Queued"
                    Return OrderBase.EnumOrderStatus.Pending

                Case "Triggered"
                    Return OrderBase.EnumOrderStatus.Open


                Case "Activated"
                    Return OrderBase.EnumOrderStatus.Open


                Case "PendingRiskReview"
                    Return OrderBase.EnumOrderStatus.Edited

                Case "ContingentOrder"
                    Return OrderBase.EnumOrderStatus.Edited


            End Select

            Return OrderBase.EnumOrderStatus.Nothing

        End Function

        ''' <summary>
        ''' Maps side text to an order action. Unlisted text gives Nothing.
        ''' </summary>
        Private Function GetOrderAction(status As String) As OrderBase.enumOrderAction

            Select Case status

                Case "Buy"
                    Return OrderBase.enumOrderAction.Buy
                Case "Sell"
                    Return OrderBase.enumOrderAction.Sell

                Case "Short"
                    Return OrderBase.enumOrderAction.SellShort

                Case "Cov"
                    Return OrderBase.enumOrderAction.Cov

                Case "BTO"
                    Return OrderBase.enumOrderAction.BuyToOpen

                Case "STO"
                    Return OrderBase.enumOrderAction.SellToOpen


                Case "STC"
                    Return OrderBase.enumOrderAction.SellToClose

                Case "BTC"
                    Return OrderBase.enumOrderAction.BuyToClose
            End Select

            Return OrderBase.enumOrderAction.Nothing

        End Function
        ''' <summary>
        ''' Maps one JSON order. The symbol comes from the id cache, so an uncached symbolId leaves
        ''' it Nothing. A missing field makes the late-bound access throw, and the exception is
        ''' stored in the order's Errors, leaving a partly filled order.
        ''' </summary>
        Private Function NextOrder(e As Object) As OrderList
            Dim RET As OrderList
            RET = New OrderList


            Try
                With RET

                    .orderId = XMLNumericValue(e, "id", 0)

                    .Quote.symbol = FindProductID(CInt(XMLNumericValue(e, "symbolId", 0)))
                    ' Option symbols are expanded first, so the expiry, call/put and strike copied
                    ' below come from the parsed symbol.
                    If garleDor.Abstracts.Quote.IsOptionSymbology(.Quote.symbol) Then
                        .Quote.ConvertFromOptionSymbology(.Quote.symbol)
                    End If

                    .orderAction = GetOrderAction(e("side"))

                    .orderedQuantity = XMLNumericValue(e, "totalQuantity", 0)
                    .filledQuantity = XMLNumericValue(e, "filledQuantity", 0)

                    .limitPrice = XMLNumericValue(e, "limitPrice", 0)
                    .stopPrice = XMLNumericValue(e, "stopPrice", 0)

                    .allOrNone = e("isAllOrNone")
                    .orderExecutedTime = e("updateTime")
                    .orderPlacedTime = e("creationTime")



                    .orderStatus = GetOrderStatus(e("state"))
                    .orderTerm = ParseOrderTerm(e("timeInForce"))

                    .priceType = GetOrderPriceType(e("orderType"))

                    .expDay = .Quote.expirationDay
                    .expMonth = .Quote.expirationMonth
                    .expYear = .Quote.expirationYear
                    .callPut = .Quote.OptionType
                    .strikePrice = .Quote.strikePrice
                    .executedPrice = XMLNumericValue(e, "avgExecPrice", 0)


                    .routingDestination = GetOrderRoutingDestination(e("orderRoute"))
                    ' The broker's order id doubles as the client order id.
                    .clientOrderId = .orderId


                End With
            Catch ex As Exception
                RET.Errors.Add(ex)
            End Try


            Return RET


        End Function

        ''' <summary>
        ''' Unlisted order types are read as Market.
        ''' </summary>
        Private Function GetOrderPriceType(e As String) As OrderBase.EnumPriceType

            Select Case e
                Case "Limit"
                    Return OrderBase.EnumPriceType.Limit

                Case "Market"
                    Return OrderBase.EnumPriceType.Market

                Case "Stop"
                    Return OrderBase.EnumPriceType.[Stop]


                Case "StopLimit"
                    Return OrderBase.EnumPriceType.StopLimit

            End Select
            Return OrderBase.EnumPriceType.Market

        End Function
        ''' <summary>
        ''' Every route is reported as Autoselect.
        ''' </summary>
        Private Function GetOrderRoutingDestination(e As String) As OrderBase.EnumRoutingDestination
            Return OrderBase.EnumRoutingDestination.Autoselect
        End Function
#End Region

#Region "ISupportFixedDisclaimerMessage implementation"
        ''' <summary>
        ''' Returns fixed HTML naming the broker and linking to its commission page.
        ''' </summary>
        Public Function GetFixedDisclaimerMessage() As String Implements ISupportFixedDisclaimerMessage.GetFixedDisclaimerMessage
            'Read the fixed disclaimer message in HTML format
            Return "<p><font size='2' face='Arial'>All orders are processed by Questrade, Inc. Standard charges will apply. Click <a target='_blank'   href='http://www.questrade.com/pricing/DIY-Trading/commissions/stocks'>here</a> for details.Please contact Questrade, Inc. for your account agreement and disclosures.</font></p>"
        End Function
#End Region

        ''' <summary>
        ''' Its single value, 1, is also the key text that GetSupportedServicesMapping registers and
        ''' RequestCustomService parses.
        ''' </summary>
        Private Enum EnumCustomRequestID As Integer
            SymbolUpdate = 1
        End Enum
    End Class
End Namespace
