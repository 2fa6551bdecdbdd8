Imports System.Net
Imports SylaTro.Communications.ZalbeVia
Imports garleDor.Abstracts
Imports garleDor.Brokers
Imports garleDor.Data.DataContainers.DataPoolManager
Imports garleDor.Market
Imports garleDor.OAuthSilverLight
Imports garleDor.Provider.Broker
Imports System.Xml
Imports System.Text
Imports System.IO
Imports garleDor.Provider
Imports A

Namespace DataProvider

    ''' <summary>
    ''' TradeKing broker provider built on BrokersInternalBase. GetURLBasedOnSubService turns a
    ''' DataRouter's service type into a resource path, and the SignURL overloads wrap that path in
    ''' an OAuth 1.0 HMAC-SHA1 Authorization header. Services_DoWork_Thread sends the request
    ''' synchronously and hands any non-empty reply to ProcessBrokerResponse, which in turn reaches
    ''' ProcessXML or ProcessXMLError. ProcessXML turns the XML into model lists. The token exchange
    ''' runs separately through webClient and ProcessTokens.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class TradeKINGDataProvider
        Inherits BrokersInternalBase
        Implements Provider.ISupportEquityTopListEnumerations

#Region "Constants"
        Private Const HOST As String = "https://developers.tradeking.com"
#End Region

#Region "Constructors"

        Sub New()

            ' KeyName identifies this provider to the base class.
            MyBase.KeyName = "TradeKing"

            ' GetSymbology substitutes these three values when a synthetic quote's symbol contains
            ' COMP, DJI or SPX.
            MyBase.QuoteDJI = "DJI"
            MyBase.QuoteNASD = "COMP"
            MyBase.QuoteSPX = "SPX"

            ' The capability flags say that FIXML and equity options are supported and that order
            ' routing is not.
            MyBase.Supports_FIXML = True
            MyBase.SupportsEquityOptions = True
            MyBase.SupportsOrderRouting = False

            ' OAuth application credentials
            Me.OAuth_Consumer_Key = "YOUR_CONSUMER_KEY"
            ' These setters forward straight into oauthClient, so the client already holds the
            ' pair before the two explicit assignments below.
            Me.OAuth_Consumer_Secret = "YOUR_CONSUMER_SECRET"

            Me.oauthClient.oauth_consumer_key = Me.OAuth_Consumer_Key
            Me.oauthClient.oauth_consumer_secret = Me.OAuth_Consumer_Secret

            ' One commission structure is registered for each asset class, equities and options.
            ' The two differ in their amounts and in the final flag.
            Me.Fees.Add(EnumCommssionBasedAssetClass.ASSET_CLASS_EQUITY, New BrokerCommissionStructure(4.95D, 4.95D, 0, 0, False))
            Me.Fees.Add(EnumCommssionBasedAssetClass.ASSET_CLASS_OPTIONS, New BrokerCommissionStructure(0.65D, 0.65D, 0, 0, True))
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' None of the OAuth properties has a backing field of its own. Each reads and writes the
        ''' matching member of oauthClient, so whatever is set here is exactly what the SignURL
        ''' overloads sign with.
        ''' </summary>
        Public Overrides Property OAuth_Consumer_Key() As String
            Get
                Return Me.oauthClient.oauth_consumer_key
            End Get
            Set(value As String)
                Me.oauthClient.oauth_consumer_key = value
            End Set
        End Property

        ''' <summary>
        ''' Like the consumer key, the secret lives only in oauthClient.
        ''' </summary>
        Public Overrides Property OAuth_Consumer_Secret() As String
            Get
                Return Me.oauthClient.oauth_consumer_secret
            End Get
            Set(value As String)
                Me.oauthClient.oauth_consumer_secret = value
            End Set
        End Property

        ''' <summary>
        ''' The token is replaced by ProcessTokens once the access-token exchange succeeds.
        ''' </summary>
        Public Overrides Property OAuth_Token() As String
            Get
                Return Me.oauthClient.oauth_token
            End Get
            Set(value As String)
                Me.oauthClient.oauth_token = value
            End Set
        End Property

        ''' <summary>
        ''' The token secret is paired with OAuth_Token in every signature and is replaced alongside
        ''' it.
        ''' </summary>
        Public Overrides Property OAuth_Token_Secret() As String
            Get
                Return Me.oauthClient.oauth_token_secret
            End Get
            Set(value As String)
                Me.oauthClient.oauth_token_secret = value
            End Set
        End Property

        ''' <summary>
        ''' GetAccessTokenAsync reads the verifier, so it must be set before that call.
        ''' </summary>
        Public Overrides Property OAuth_Verifier() As String
            Get
                Return Me.oauthClient.oauth_verifier
            End Get
            Set(value As String)
                Me.oauthClient.oauth_verifier = value
            End Set
        End Property

#End Region

#Region "Fields"
        ''' <summary>
        ''' SignURL sends this as a header on POST requests only. Because VB treats Nothing and an
        ''' empty string as equal in this comparison, an empty value is not sent either.
        ''' </summary>
        Public TKI_TRADEPASS As String
        ''' <summary>
        ''' Sent on every POST in lower case, giving the text "true" or "false".
        ''' </summary>
        Public TKI_OVERRIDE As Boolean = True

        Private TestWebClientIsRunning As Boolean

        ''' <summary>
        ''' Holds the credentials and the APIHost that the signing and URL-building methods read.
        ''' Because it is NonSerialized, its contents are not part of this object's serialized
        ''' state.
        ''' </summary>
        <NonSerialized()> _
        Private oauthClient As New TradeKING_OAuth()

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Get a signed URL for POST transaction
        ''' </summary>
        Public Function SignPostURL(url As String) As OrderProcessParameters
            ' Signs as POST, which also adds the TKI_TRADEPASS and TKI_OVERRIDE headers.
            Return Me.SignURL(url, "POST")
        End Function

        ''' <summary>
        ''' Get a signed url for GET transaction
        ''' </summary>
        Public Function SignURL(url As String) As OrderProcessParameters
            ' Signs as GET, so neither of the custom POST headers is added.
            Return Me.SignURL(url, "GET")
        End Function

        Public Function SignURLWithhost(url As String, APIHost As String) As OrderProcessParameters
            ' Uses the stored consumer and token pairs and always signs as GET.
            Return Me.SignURL(APIHost, url, Me.OAuth_Consumer_Key, Me.OAuth_Consumer_Secret, Me.OAuth_Token, Me.OAuth_Token_Secret, "GET")
        End Function

        Public Function SignURL(url As String, HttpMethod As String) As OrderProcessParameters
            ' Fills in the stored credentials and lets the caller choose the HTTP method.
            Return Me.SignURL(url, Me.OAuth_Consumer_Key, Me.OAuth_Consumer_Secret, Me.OAuth_Token, Me.OAuth_Token_Secret, HttpMethod)
        End Function

        Private Function SignURL(url As String, oauth_consumer_key As String, oauth_consumer_secret As String, oauth_token As String, oauth_token_secret As String, HttpMethod As String) As OrderProcessParameters
            ' Supplies oauthClient's APIHost as the host argument.
            Return Me.SignURL(oauthClient.APIHost, url, oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, HttpMethod)
        End Function

        Private Function SignURL(APIHost As String, url As String, oauth_consumer_key As String, oauth_consumer_secret As String, oauth_token As String, oauth_token_secret As String, HttpMethod As String) As OrderProcessParameters
            ' A leading slash is dropped before the path is appended to the host text, so
            ' "/accounts.xml" and "accounts.xml" produce the same URL.
            If url.StartsWith("/") Then url = url.Substring(1)
            Dim s As String = String.Format(oauthClient.APIHost & "{0}", url)
            ' The concatenated text must form an absolute URI, or the Uri constructor throws.
            Dim FullURI As New Uri(s)
            Dim normalizedRequestParameters As String = ""
            Dim normalizedUrl As String = ""
            Dim oauth_version As String = "1.0"
            ' A fresh timestamp and nonce are made for each call. The same two values must go into
            ' both the signature and the header, or the signature will not match.
            Dim timestamp As String = OAuth.OAuthBase.GenerateTimeStamp()
            Dim nonce As String = OAuth.OAuthBase.GenerateNonce()
            Dim oauth_signature_method As String = "HMAC-SHA1"

            ' Call the internal Signature Generator
            Dim signature As String = OAuthBase.GenerateSignature(FullURI, oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, HttpMethod, timestamp, nonce, normalizedUrl, normalizedRequestParameters, Nothing)

            ' The header takes the form OAuth key="value", with each pair followed by a comma. The
            ' signature is URL-encoded before it is placed in its quotes.
            Dim sb As New StringBuilder()
            sb.Append("OAuth ")
            sb.AppendFormat("oauth_consumer_key=""{0}"",", oauth_consumer_key)
            sb.AppendFormat("oauth_token=""{0}"",", oauth_token)
            sb.AppendFormat("oauth_signature_method=""{0}"",", oauth_signature_method)
            sb.AppendFormat("oauth_signature=""{0}"",", OAuth.OAuthBase.UrlEncode(signature))
            sb.AppendFormat("oauth_timestamp=""{0}"",", timestamp)
            sb.AppendFormat("oauth_nonce=""{0}"",", nonce)
            sb.AppendFormat("oauth_version=""{0}"",", oauth_version)

            ' The caller sends the absolute URL together with these headers. This method performs
            ' no network call itself.
            Dim op As New OrderProcessParameters()
            op.URL = FullURI.AbsoluteUri
            op.Headers(HttpRequestHeader.Authorization) = sb.ToString()

            ' This comparison is on the exact text "POST", so the custom headers appear only when
            ' SignPostURL or a caller passes that string.
            If HttpMethod = "POST" Then
                If TKI_TRADEPASS <> Nothing Then op.Headers("TKI_TRADEPASS") = Me.TKI_TRADEPASS
                op.Headers("TKI_OVERRIDE") = Me.TKI_OVERRIDE.ToString.ToLower
            End If

            Return op

        End Function

#Region "XML"
        ''' <summary>
        ''' Builds an error DataRouter for a failed broker reply. It first tries to read the
        ''' &lt;error&gt; child of the root element. Any failure, such as unparsable XML or a
        ''' missing element, falls back to the raw message. An empty or Nothing message becomes the
        ''' fixed lost-message text.
        ''' </summary>
        Friend Overrides Function ProcessXMLError(e As Data.DataContainers.DataPoolManager.EnumServicesSubTypes, Message As String, dr As Data.DataContainers.DataRouter) As Object

            Dim errstr As String
            Try
                Dim settings As XmlReaderSettings = New XmlReaderSettings()
                settings.IgnoreWhitespace = True

                ' load xdocument
                Dim doc As XDocument = XDocument.Load(XmlReader.Create(New StringReader(Message), settings))
                errstr = doc.Root.Element("error").Value
            Catch ex As Exception

                ' In VB this comparison is also true for an empty string, not only for Nothing.
                If Message = Nothing Then
                    errstr = "Error - an error from broker occurred but the actual message was lost."
                Else
                    errstr = Message
                End If

            End Try

            ' The new router keeps the service path and router type and carries the error text.
            ' The original request object is copied across so the caller can match the error to
            ' its request.
            Dim Dr2 As New Data.DataContainers.DataRouter(dr.ServicePath, errstr, dr.DataRouterType, True)
            Dr2.OriginalRequestObject = dr.OriginalRequestObject
            Return Dr2

        End Function

        ''' <summary>
        ''' ProcessTag returns text, so the numeric and date defaults are converted to strings. A
        ''' missing expiry yields the current date and time after CDate parses that text back.
        ''' </summary>
        Private Sub PopulateOptionChainSuperBase(xd As XElement, chain As OptionChainSuperBase)
            With chain
                ' underlying
                .symbol = ProcessTag(xd, "symbol", 0)
                ' expiration date
                .SetExpiration(CDate(ProcessTag(xd, "expiry", Now)))
            End With
        End Sub

        ''' <summary>
        ''' Fills one option row from a displaydata element. The shared symbol and expiry are set
        ''' first, then the pricing fields.
        ''' </summary>
        Private Sub PopulateOptionChain(xd As XElement, chain As OptionChain)

            ' The feed reports a change rather than a previous close, so the previous close is
            ' derived as last minus change. For example, last 2.50 with change 0.30 gives a
            ' previous close of 2.20.
            Dim changeAmount As Decimal
            PopulateOptionChainSuperBase(xd, chain)
            With chain
                ' strike
                .strikePrice = ProcessTag(xd, "strike", 0)

                ' Only a value that compares equal to "Call" becomes a call; every other value,
                ' including a missing tag, is treated as a put.
                .OptionType = If(ProcessTag(xd, "optiontype", "CALL") = "Call", OptionChain.EnumchainType.Call, OptionChain.EnumchainType.Put)

                ' ask
                .ask = ProcessTag(xd, "askprice", 0)

                ' bid
                .bid = ProcessTag(xd, "bidprice", 0)

                ' volume
                .totalVolume = ProcessTag(xd, "volume", 0)

                ' open interest
                .openInterest = ProcessTag(xd, "openinterest", 0)

                ' last trade price
                .lastTrade = ProcessTag(xd, "lastprice", 0)

                ' change
                changeAmount = ProcessTag(xd, "change", 0)

                ' prev-close
                .prevClose = .lastTrade - changeAmount

            End With
        End Sub

        ''' <summary>
        ''' Parses the reply once, then dispatches on the service type. Each branch builds and
        ''' returns its own result. Most branches read the root element through doc.FirstNode, so
        ''' that node must be an element. Parse and cast errors are not caught here and reach the
        ''' caller.
        ''' </summary>
        Friend Overrides Function ProcessXML(e As Data.DataContainers.DataPoolManager.EnumServicesSubTypes, XmlString As String, dr As Data.DataContainers.DataRouter) As Object

            Dim super As Object

            Dim settings As XmlReaderSettings = New XmlReaderSettings()
            settings.IgnoreWhitespace = True

            ' load xdocument
            Dim doc As XDocument = XDocument.Load(XmlReader.Create(New StringReader(XmlString), settings))

            XmlString = Nothing
            super = Nothing

            Dim ServicesResponseString As String = e.ToString & "Response"

            Select Case e

                ' Produces a list holding exactly one balance, built from the raw A.AccountBalance
                ' shape.
                Case EnumServicesSubTypes.AccountBalanceRequest

                    super = New List(Of Abstracts.AccountBalance)

                    Dim nb As New Abstracts.AccountBalance

                    ' The account ID is not in the reply; it comes from the router's ACCTID
                    ' parameter supplied with the request.
                    Dim ACCTID As String = CStr(dr.AdditionalParameters("ACCTID"))

                    Dim xd As XElement = CType(doc.FirstNode, XElement).Element("accountbalance")

                    ' ax mirrors the XML layout. The root and its three sections are loaded
                    ' separately because each section is a nested element.
                    Dim ax As New A.AccountBalance()

                    ' reflection loader
                    With ax
                        .LoadChildren(xd)
                        .BuyingPower.LoadChildren(xd.Element("buyingpower"))
                        .Money.LoadChildren(xd.Element("money"))
                        .Securities.LoadChildren(xd.Element("securities"))
                    End With

                    ' final model populate
                    With nb
                        .BrokerID = MyBase.ProviderID
                        .accountID = ACCTID
                        ' A positive margin balance marks the account as margin. A zero or
                        ' negative one marks it as cash, so a margin balance of 0 yields
                        ' cash_account.
                        .AccountBalanceType = If(ax.Money.marginbalance > 0, Abstracts.AccountBalance.EnumAccountBalanceType.stock_margin, Abstracts.AccountBalance.EnumAccountBalanceType.cash_account)
                        .cashAvailableForInvestment = ax.Money.cashavailable
                        .cashAvailableForWithdrawal = ax.BuyingPower.cashavailableforwithdrawal
                        .cashBalance = ax.cashbalance
                        .dtBalance = ax.BuyingPower.daytrading
                        .fedCall = ax.fedcall
                        .marginBalance = ax.Money.marginbalance
                        .marginEquity = ax.marginmv
                        .netAccountValue = ax.accountvalue

                        ' The maximum withdrawal is reported from the same field as the cash
                        ' available for withdrawal.
                        .maxAvailableForWithdrawal = ax.BuyingPower.cashavailableforwithdrawal

                        .totalLongValue = ax.Securities.totalLongValue
                        .totalShortValue = ax.Securities.totalShortValue
                        .totalSecuritiesMktValue = ax.Securities.total

                    End With

                    nb.BrokerID = MyBase.ProviderID
                    super.Add(nb)
                    Return super

                ' Each child of <accounts> becomes one Account taking its ID from the child's
                ' <account> element. A missing <accounts> element gives an empty list. A child
                ' without <account> throws when its value is read.
                Case EnumServicesSubTypes.AccountList
                    super = New List(Of Account)
                    Dim xe As XElement = CType(doc.FirstNode, XElement).Element("accounts")
                    If xe IsNot Nothing Then
                        For Each accountElement As XElement In xe.Elements

                            Dim na As New Account
                            na.accountID = accountElement.Element("account").Value
                            ' Every account is labelled "Live"; nothing in the reply is consulted
                            ' for this label.
                            na.accountDesc = "Live"

                            na.BrokerID = MyBase.ProviderID
                            super.Add(na)
                        Next
                    End If

                    Return super

                Case EnumServicesSubTypes.OptionExpiredatesRequest

                    Dim w As Boolean = True

                    super = New List(Of OptionChainExpirationDate)

                    Dim xe As XElement = CType(doc.FirstNode, XElement).Element("expirationdates")

                    ' oe is only a scratch object here. Each date passes through SetExpiration and
                    ' GetExpiration so that the comparison in dl uses the same normalized value
                    ' the output objects will hold.
                    Dim oe As New OptionChainExpirationDate
                    Dim dl As New List(Of DateTime)

                    Dim oc As OptionChainExpirationDateRequest = CType(dr.OriginalRequestObject, OptionChainExpirationDateRequest)

                    If w = True Then
                        oe.DataOwnerKey = oc.DataOwnerKey

                        For Each xd As XElement In xe.Elements

                            ' CDate parses the element text using the current culture.
                            oe.SetExpiration(CDate(xd.Value))

                            'check if dates list contains this new date
                            If dl.Contains(oe.GetExpiration) = False Then 'if it does not then we should add it..
                                dl.Add(oe.GetExpiration)
                            End If

                        Next
                    Else

                        For Each xd As XElement In xe.Elements

                            PopulateOptionChainSuperBase(xd.Element("displaydata"), oe)
                            oe.DataOwnerKey = oc.DataOwnerKey

                            'check if dates list contains this new date
                            If dl.Contains(oe.GetExpiration) = False Then 'if it does not then we should add it..
                                dl.Add(oe.GetExpiration)
                            End If

                        Next
                    End If

                    ' Next, one new object is emitted per distinct date in ascending order, each
                    ' stamped with the request's owner key and symbol. For example, dates
                    ' collected in the order C, A, B, where A is earlier than B and B earlier than
                    ' C, are emitted as A, B, C.
                    xe = Nothing

                    ' distinct dates in ascending order
                    dl.GroupBy(Function(c) c).OrderBy(Function(ee) ee.Key).ToList.ForEach(
                    Sub(d)
                        ' A new instance is needed on each pass because the list keeps references.
                        ' Reusing oe would leave every entry pointing at the same object with the
                        ' last date.
                        oe = New OptionChainExpirationDate
                        With oe
                            .DataOwnerKey = oc.DataOwnerKey
                            .symbol = oc.symbol
                            .SetExpiration(d.Key)
                        End With
                        super.Add(oe)
                    End Sub)
                    Return super

                Case EnumServicesSubTypes.OptionChainRequest

                    ' dr.OriginalRequestObject must be an OptionChainRequest. It decides both the
                    ' mode and the expiration to match.
                    Dim optionChainRequest As OptionChainRequest = CType(dr.OriginalRequestObject, OptionChainRequest)

                    Dim ol As New List(Of OptionChain)

                    Dim xe As XElement = CType(doc.FirstNode, XElement).Element("prices")

                    Dim oc As New OptionChain

                    Dim dt As DateTime
                    Dim expiration As DateTime = optionChainRequest.GetExpiration()
                    Dim currentdate As DateTime = Now

                    Dim strikeList As New List(Of Decimal)

                    ' The reply has two shapes. A strikes-only reply is a flat list of strike
                    ' values. A full reply is a list of elements that each carry a <displaydata>
                    ' child.
                    For Each xd As XElement In xe.Elements

                        oc = New OptionChain
                        ' In strikes-only mode each element's text is one strike. Only the first
                        ' occurrence of each strike is kept, and it is given the request's
                        ' expiration, symbol and owner key.
                        If optionChainRequest.RequiresStrikesOnly = True Then

                            ' CDec throws on text that is not a number, and the exception leaves
                            ' ProcessXML.
                            oc.strikePrice = CDec(xd.Value)
                            If strikeList.Contains(oc.strikePrice) = False Then
                                oc.DataOwnerKey = optionChainRequest.DataOwnerKey
                                oc.SetExpiration(optionChainRequest.GetExpiration)
                                oc.symbol = optionChainRequest.symbol
                                strikeList.Add(oc.strikePrice)
                                ol.Add(oc)
                            End If

                        Else

                            Dim displayData As XElement = xd.Element("displaydata")

                            If displayData IsNot Nothing Then

                                ' The expiry must equal the requested expiration exactly, time of
                                ' day included. The loop stops at the first element dated later,
                                ' so the reply is expected to be sorted by expiry. Any matching
                                ' rows after a later one would be missed.
                                dt = CDate(displayData.Element("expiry").Value)

                                If dt = expiration Then

                                    oc = New OptionChain

                                    ' strikeList is keyed by strike alone. Once a strike has been
                                    ' added, any later element with the same strike and expiration
                                    ' is dropped, whatever its option type.
                                    PopulateOptionChain(displayData, oc)

                                    ' Protect against duplicate strike price
                                    If strikeList.Contains(oc.strikePrice) = False Then
                                        oc.DataOwnerKey = optionChainRequest.DataOwnerKey
                                        strikeList.Add(oc.strikePrice)
                                        ol.Add(oc)
                                    End If

                                End If

                                ' past the requested expiration, stop.
                                If dt > expiration Then Exit For

                            End If
                        End If

                    Next

                    ' This branch returns ol rather than super.
                    Return ol

                ' Plain quotes and top-list entries share one parser. A top-list entry reads only
                ' symbol, last price, volume and rank. A plain quote also reads prices, sizes,
                ' ranges, times and fundamentals.
                Case EnumServicesSubTypes.Quote, EnumServicesSubTypes.Quote_Pending_Approval, EnumServicesSubTypes.Equity_Top_List

                    Dim isTopList As Boolean = (e = EnumServicesSubTypes.Equity_Top_List)

                    If isTopList Then

                        super = New List(Of EquityTopListQuote)

                    Else
                        super = New List(Of Quote)

                    End If

                    Dim addData As Boolean = True

                    Dim xe As XElement = CType(doc.FirstNode, XElement).Element("quotes")

                    Dim quoteElement As XElement
                    Dim rootElement As XElement 'sub element of quotes node
                    Dim instrument As XElement 'sub element of quotes node
                    Dim extendedquote As XElement 'sub element of quote
                    Dim nq As Quote
                    Dim change As Decimal
                    Dim changeMultiplier As Single = 1

                    ' each quote node
                    For Each quoteNode As XElement In xe.Elements

                        If isTopList Then
                            nq = New EquityTopListQuote
                        Else
                            nq = New Quote
                        End If

                        ' IsDataReady stays False until the fields have been filled in.
                        nq.IsDataReady = False

                        If CBool(addData) = True Then

                            rootElement = quoteNode

                            ' A missing chg_sign defaults to "d", so the change is taken as
                            ' negative unless the sign says otherwise. For example, chg 1.25 with
                            ' sign "d" gives a change of -1.25, and last 50 then yields a previous
                            ' close of 51.25.
                            changeMultiplier = If(ProcessTag(rootElement, "chg_sign", "d") = "d", -1.0F, 1.0F)
                            ' ProcessTag returns text, which is converted to a number implicitly
                            ' when multiplied.
                            change = ProcessTag(rootElement, "chg", 0) * changeMultiplier

                            With nq
                                .symbol = ProcessTag(rootElement, "symbol", "")

                                .lastTrade = ProcessTag(rootElement, "last", 0)
                                .totalVolume = ProcessTag(rootElement, "vl", 0)

                                If isTopList Then
                                    ' The cast is safe on this branch because nq was created as an
                                    ' EquityTopListQuote whenever isTopList is true.
                                    CType(nq, EquityTopListQuote).Rank = ProcessTag(rootElement, "rank", 0)
                                Else

                                    .symbolDesc = ProcessTag(rootElement, "name", "")
                                    .companyName = ProcessTag(rootElement, "name", "")

                                    .high = ProcessTag(rootElement, "hi", 0)
                                    .low = ProcessTag(rootElement, "lo", 0)

                                    .prevClose = .lastTrade - change

                                    .bid = ProcessTag(rootElement, "bid", 0)
                                    .ask = ProcessTag(rootElement, "ask", 0)
                                    .askSize = ProcessTag(rootElement, "asksize", 0)
                                    .bidSize = ProcessTag(rootElement, "bidsize", 0)
                                    .askSize = ProcessTag(rootElement, "asksz", 0)
                                    .bidSize = ProcessTag(rootElement, "bidsz", 0)

                                    .open = ProcessTag(rootElement, "opn", 0)
                                    .low52 = ProcessTag(rootElement, "wk52lo", 0)
                                    .high52 = ProcessTag(rootElement, "wk52hi", 0)
                                    .prevDayVolume = ProcessTag(rootElement, "pvol", 0)

                                    ' A missing bid or ask time falls back to the current time.
                                    .bidTime = ProcessTag(rootElement, "bid_time", Now)

                                    .askTime = ProcessTag(rootElement, "ask_time", Now)

                                    .beta = ProcessTag(rootElement, "beta", 0)
                                    .DateTime = ProcessTag(rootElement, "datetime", Now)
                                    .eps = ProcessTag(rootElement, "eps", 0)

                                End If

                            End With

                            nq.IsDataReady = True

                            ' SetFromSymbol runs after IsDataReady is set and after the symbol has
                            ' been read.
                            nq.SetFromSymbol(nq.symbol) ' need to set exchange etc..

                        Else

                            quoteElement = quoteNode.Element("quote")
                            instrument = quoteNode.Element("instrument")
                            extendedquote = quoteElement.Element("extendedquote")

                            With nq
                                .symbol = ProcessTag(instrument, "sym", "")

                                If CBool(quoteNode.Element("unknownsymbol").Value) = False Then
                                    .symbolDesc = ProcessTag(instrument, "desc", "")
                                    .lastTrade = ProcessTag(quoteElement, "lastprice", 0)
                                    .ask = ProcessTag(quoteElement, "askprice", 0)
                                    .bid = ProcessTag(quoteElement, "bidprice", 0)
                                    .companyName = ProcessTag(quoteElement, "name", "")

                                    .askSize = ProcessTag(extendedquote, "asksize", 0)
                                    .bidSize = ProcessTag(extendedquote, "bidsize", 0)
                                    .prevClose = ProcessTag(extendedquote, "prevclose", 0)
                                    .open = ProcessTag(extendedquote, "openprice", 0)
                                    .low = ProcessTag(extendedquote, "lowprice", 0)
                                    .low52 = ProcessTag(extendedquote, "low52price", 0)
                                    .high = ProcessTag(extendedquote, "highprice", 0)
                                    .high52 = ProcessTag(extendedquote, "high52price", 0)
                                    .totalVolume = ProcessTag(extendedquote, "sessionvolume", 0)
                                    .IsDataReady = True
                                End If

                            End With

                        End If

                        ' Sizes are scaled by 100 for every quote that is not an option, top-list
                        ' entries included. A reported bid size of 3 is therefore stored as 300.
                        If nq.IsOption() = False Then
                            ' adjust our size..
                            nq.bidSize *= 100
                            nq.askSize *= 100
                        End If

                        ' ApplyFinalSettings runs after the size scaling, so it sees the adjusted
                        ' sizes.
                        nq.ApplyFinalSettings()

                        super.Add(nq)

                    Next

                    Return super

                ' No parsing is done for product lookups. The empty list falls out of the Select
                ' and is returned by the final Return.
                Case EnumServicesSubTypes.ProductLookup, EnumServicesSubTypes.ProductLookupRequest

                    super = New List(Of ProductLookUp)
                    ServicesResponseString = "ProductLookupResponse"

                Case EnumServicesSubTypes.AccountPositionsRequest

                    super = New List(Of AccountPosition)

                    ' As with balances, the account number comes from the request's ACCTID
                    ' parameter, not from the reply.
                    Dim AccountNumber As String = CStr(dr.AdditionalParameters("ACCTID"))

                    Dim xe As XElement = CType(doc.FirstNode, XElement).Element("accountholdings")

                    Dim q As AccountPosition
                    Dim i As Integer
                    ' s is a single AccountHolding reused for every holding. Its values are copied
                    ' into a fresh AccountPosition on each pass, so only q has to be new each
                    ' time.
                    Dim s As New AccountHolding

                    ' each element
                    For Each xd As XElement In xe.Elements
                        ' Any child whose local name contains "holding" is treated as a position;
                        ' other children are ignored.
                        If xd.Name.LocalName.Contains("holding") Then

                            q = New AccountPosition
                            i += 1
                            s.LoadChildren(xd)
                            s.instrument.LoadChildren(xd.Element("instrument"))
                            ' The option type is inferred from the instrument's symbol description
                            ' before it is copied to callPut.
                            s.instrument.SetOptionTypeBasedOnSymbolDescription()

                            With q
                                .BrokerID = MyBase.ProviderID
                                .accountID = AccountNumber
                                ' Only options get an explicit type code; other positions keep the
                                ' default.
                                If s.instrument.IsOption = True Then
                                    .typeCode = Quote.Enumtype.option
                                End If
                                .symbol = s.instrument.Symbol
                                .description = s.instrument.SymbolDescription
                                .costBasis = s.costbasis

                                ' The long or short flag is set further down from the quantity: a
                                ' positive quantity gives 1 (long), while zero or a negative
                                ' quantity gives 2 (short).
                                .qty = s.qty
                                .marketValue = s.marketvalue
                                .strikePrice = s.instrument.StrkPx
                                .SetOptionExpirationDate(s.instrument.MaturityDateToDate)
                                .callPut = s.instrument.OptionType

                                .PricePaid = s.purchaseprice
                                ' 1 = Long, 2 = Short
                                .longOrShort = If(s.qty > 0, 1, 2)
                            End With

                            q.BrokerID = MyBase.ProviderID

                            super.Add(q)

                        End If

                    Next

                    ' An account with no holdings still yields one entry: a position carrying only
                    ' broker and account, marked for removal. The list is therefore never empty.
                    If CType(super, List(Of AccountPosition)).Count = 0 Then
                        q = New AccountPosition()

                        With q
                            .BrokerID = MyBase.ProviderID
                            .accountID = AccountNumber

                            .MarkForRemoval()
                        End With
                        super.Add(q)

                    End If

                    Return super

                ' Each child of <orderstatus> carries a whole FIXML document as text, which is
                ' parsed separately.
                Case EnumServicesSubTypes.OrderListRequest

                    super = New List(Of OrderList)

                    Dim xe As XElement = CType(doc.FirstNode, XElement).Element("orderstatus")
                    Dim dochtml As XDocument

                    Dim orderqty, instrument, ordering As XElement
                    Dim AccountNumber As String = CStr(dr.AdditionalParameters("ACCTID"))

                    Dim o As OrderList
                    Dim xml As String
                    Dim w As FixOrder = New FixOrder()

                    For Each xi As XElement In xe.Elements

                        ' strip the namespaces off each element before parsing
                        dochtml = XDocument.Load(New StringReader(xi.Value.Replace("xmlns=", "NXo=")))

                        ' The order element is taken as the first child of the embedded document's
                        ' root. A first node that is not an element makes the cast throw.
                        ordering = CType(CType(dochtml.FirstNode, XElement).FirstNode, XElement)
                        xml = ProcessAttribute(ordering, "Txt", "")

                        ' Orders that carry a Txt attribute are skipped, so only orders without
                        ' one appear in the list. An empty Txt also counts as absent.
                        If xml = Nothing Then

                            o = New OrderList
                            ' A fresh FixOrder is loaded for each order so that no field carries
                            ' over from the previous one.
                            w = New FixOrder()

                            instrument = ordering.Element("Instrmt")
                            orderqty = ordering.Element("OrdQty")
                            w.Load(ordering)
                            w.Instrument.Load(instrument)
                            w.OrderQty.Load(orderqty)

                            'Populate Order List 
                            o = FixOrderConverter.ToOrderList(w)

                            ' A completely filled order with no executed price takes its limit
                            ' price instead. For example, a limit of 10.50 with an executed price
                            ' of 0 is reported as executed at 10.50.
                            If o.IsCompletelyFilled AndAlso o.executedPrice = 0 AndAlso o.limitPrice > 0 Then
                                o.executedPrice = o.limitPrice
                            End If

                            With o
                                .BrokerID = MyBase.ProviderID
                                .accountID = AccountNumber
                            End With
                            super.Add(o)
                        End If
                    Next

                    Return super

                Case EnumServicesSubTypes.Order_Que_Cancel

                    ' Success is detected by this substring appearing anywhere in the document
                    ' text, which matches either capitalization of the first letter. Otherwise the
                    ' method returns Nothing.
                    If doc.ToString.Contains("uccessful") Then

                        Dim drx As New Data.DataContainers.DataRouter(dr.ServicePath, Nothing, dr.DataRouterType)
                        drx.OriginalRequestObject = dr.OriginalRequestObject

                        Dim o As New OrderList
                        o.BrokerID = MyBase.ProviderID

                        Dim w As New FixOrder

                        ' The FIXML fields are read directly from the root element of the reply.
                        w.LoadChildren(doc.Root)

                        o.clientOrderId = w.clientorderid
                        o.orderId = w.OrdID
                        o.orderStatus = FixOrderConverter.FromFIXOrderStatus(w.OrdStatus)

                        drx.Data = o

                        Return drx
                    Else
                        ' not success.
                        Return Nothing
                    End If

                Case EnumServicesSubTypes.Order_Que

                    Dim k As New Data.DataContainers.DataRouter(dr.ServicePath, Nothing, dr.DataRouterType)
                    ' The router carries a copy of the order rather than the order itself.
                    k.OriginalRequestObject = CType(dr.OriginalRequestObject, Order).Copy

                    Dim o As New OrderList
                    o.BrokerID = MyBase.ProviderID

                    ' A reply that fails to load still produces a result. The order list then
                    ' holds only the broker ID, since the exception is swallowed.
                    Try

                        Dim w As New FixOrder

                        w.LoadChildren(doc.Root)

                        o.clientOrderId = w.clientorderid
                        o.orderId = w.OrdID
                        o.orderStatus = FixOrderConverter.FromFIXOrderStatus(w.OrdStatus)
                    Catch ex As Exception

                    End Try

                    k.Data = o

                    Return k

                ' Any other service type yields Nothing.
                Case Else

                    Return Nothing

            End Select

            Return super

        End Function
#End Region

#Region "URL API functions"

        Private Function ServicesCleanup(xmlText As String) As String
            Return xmlText.Replace("xmlns", "XXXXX_xmlns")
        End Function

        ''' <summary>
        ''' Returns the child element's text, or the default when the element is missing or holds
        ''' "na". Any exception, such as xd being Nothing, also yields the default. For example,
        ''' &lt;bid&gt;na&lt;/bid&gt; with default 0 gives "0". Callers pass numeric and date
        ''' defaults, which are converted to text.
        ''' </summary>
        Private Function ProcessTag(xd As XElement, TagName As String, DefaultValue As String) As String
            Try
                If xd.Element(TagName) IsNot Nothing AndAlso xd.Element(TagName).Value <> "na" Then
                    Return xd.Element(TagName).Value
                Else
                    Return DefaultValue
                End If

            Catch ex As Exception

            End Try
            Return DefaultValue
        End Function

        ''' <summary>
        ''' Follows the same rules as ProcessTag, but reads an attribute instead of a child element.
        ''' </summary>
        Private Function ProcessAttribute(xd As XElement, AttributeName As String, DefaultValue As String) As String
            Try
                If xd.Attribute(AttributeName) IsNot Nothing AndAlso xd.Attribute(AttributeName).Value <> "na" Then
                    Return xd.Attribute(AttributeName).Value
                Else
                    Return DefaultValue
                End If

            Catch ex As Exception

            End Try
            Return DefaultValue
        End Function

        ''' <summary>
        '''  it's important to throttle our services so as not to pound the server..
        ''' </summary>
        Protected Overrides Function MinRequestTime(t As DataProviderBaseExtension.EnumServicesTypes) As Integer

            Dim Delay As Integer

            ' Account services wait 335 ms, order services 3002 ms and all others 1002 ms,
            ' counting the 2 ms added below.
            Select Case t
                Case DataProviderBaseExtension.EnumServicesTypes.AccountServices
                    Delay = 333

                Case DataProviderBaseExtension.EnumServicesTypes.OrderServices
                    Delay = 3000

                Case Else
                    Delay = 1000
            End Select

            Return Delay + 2 ' two extra milliseconds to ensure it is met..

        End Function

        ''' <summary>
        ''' Converts a quote into the symbol text the service expects. Options use their option
        ''' symbology, with a prefix added once expired. Index quotes map to the constructor's index
        ''' symbols with any "$" removed. Any exception returns "ERRORSYMBOL".
        ''' </summary>
        Private Function GetSymbology(q As Quote) As String

            Try
                Dim r As String

                ' add symbology prefix

                Select Case q.type

                    Case Quote.Enumtype.option
                        If q.OptionIsExpired Then
                            ' An expired option is identified by the OPTIONEXP prefix followed by
                            ' its plain symbol.
                            r = "OPTIONEXP" & q.symbol
                        Else
                            r = String.Format("underlying={0}&expiration={1}-{2}-{3}&type={4}&strike={5}", q.optionUnderlier, q.expirationYear, q.expirationMonth, q.expirationDay, q.OptionType.ToString, q.strikePrice)

                            ' This value replaces the formatted query text built on the line
                            ' above, so ToOptionSymbology's result is what is returned.
                            r = q.ToOptionSymbology

                        End If
                    Case Quote.Enumtype.syn
                        r = q.symbol
                        ' These checks run in order and a later match overrides an earlier one.
                        ' Each substitution takes the constructor's values, so "$DJI" comes out as
                        ' "DJI".
                        If r.Contains("COMP") Then r = MyBase.QuoteNASD
                        If r.Contains("DJI") Then r = MyBase.QuoteDJI
                        If r.Contains("SPX") Then r = MyBase.QuoteSPX

                        r = r.Replace("$", "")
                    Case Else
                        r = q.symbol

                End Select

                Return r

            Catch ex As Exception
                Return "ERRORSYMBOL"
            End Try

        End Function

        Private Function UrlEncode(s As String) As String

            ' Uses the same encoder as the OAuth signature, so query text is escaped the way the
            ' signer expects.
            Return OAuth.OAuthBase.UrlEncode(s)

        End Function

        Public Overrides Function GetURLBasedOnSubService(dr As Data.DataContainers.DataRouter) As OrderProcessParameters
            ' Uses oauthClient's APIHost as the host.
            Return GetURLBasedOnSubService(dr, oauthClient.APIHost)
        End Function

        ''' <summary>
        ''' Maps the router's service type to a resource path, then signs it. Only order placement
        ''' is signed as POST; every other path goes through SignURLWithhost as a signed GET.
        ''' </summary>
        Public Overloads Function GetURLBasedOnSubService(dr As Data.DataContainers.DataRouter, HostURL As String) As OrderProcessParameters
            Dim postbackurl As Boolean = False
            Dim ResourcePath As String = Nothing

            Dim op As New OrderProcessParameters

            Select Case dr.ServicePath
                Case EnumServicesSubTypes.ProductLookupRequest
                    ' The lookup request is stored as the original request object, and the method
                    ' returns before the signing step below. The caller therefore receives the
                    ' empty parameters object.
                    Dim q As ProductLookUpRequest = CType(dr.AdditionalParameters("BaseAbstract"), ProductLookUpRequest)
                    dr.OriginalRequestObject = q
                    ResourcePath = ProductLookup(q.company, q.Type.ToString())
                    Return op

                Case EnumServicesSubTypes.OptionChainRequest
                    ' dr.Data must hold the chain request, and RequiresStrikesOnly selects between
                    ' the strikes and search paths. ProcessXML reads the matching reply shape.
                    Dim chainRequest As OptionChainBase = CType(dr.Data, OptionChainBase)

                    If chainRequest.RequiresStrikesOnly = True Then

                        ResourcePath = String.Format("/market/options/strikes.xml?symbol={0}", chainRequest.symbol)

                    Else

                        ResourcePath = String.Format("/market/options/search.xml?symbol={0}", chainRequest.symbol)

                    End If

                Case EnumServicesSubTypes.OptionExpiredatesRequest
                    Dim expirationRequest As OptionChainExpirationDateRequest = CType(dr.Data, OptionChainExpirationDateRequest)

                    ResourcePath = String.Format("/market/chains.xml?underlying={0}&type={1}&expiration=ALL&range=AT_THE_MONEY", expirationRequest.symbol, ToTKChainType(OptionChainBase.EnumchainType.Call))

                    ' This path, assigned last, is the one requested for expirations.
                    ResourcePath = String.Format("/market/options/expirations?symbol={0}", expirationRequest.symbol)

                Case EnumServicesSubTypes.Order_Que

                    ' Order placement is the only path signed as POST.
                    ResourcePath = "order/rest/placeequityorder"
                    postbackurl = True

                Case EnumServicesSubTypes.AccountList
                    ' The account paths that follow insert dr.Data, the account ID, directly into
                    ' the path.
                    ResourcePath = "/accounts.xml"

                Case EnumServicesSubTypes.OrderListRequest
                    ResourcePath = String.Format("/accounts/{0}/orders.xml", dr.Data)

                Case EnumServicesSubTypes.AccountBalanceRequest
                    ResourcePath = String.Format("/accounts/{0}/balances.xml", dr.Data)

                Case EnumServicesSubTypes.AccountPositionsRequest
                    ResourcePath = String.Format("/accounts/{0}/holdings.xml", dr.Data)

                Case EnumServicesSubTypes.Equity_Top_List, EnumServicesSubTypes.Equity_Top_List_Request
                    ' Only the first entry is used. It is one of the keys from
                    ' GetTopListEnumerations; for example, "topgainers" gives
                    ' "/market/toplists/topgainers.xml".
                    Dim tl As List(Of String) = CType(dr.Data, List(Of String))

                    ResourcePath = String.Format("/market/toplists/{0}.xml", tl(0))

                Case EnumServicesSubTypes.Alerts

                    ResourcePath = "accounts/rest/alerts"

                Case EnumServicesSubTypes.Quote, EnumServicesSubTypes.Quote_Pending_Approval
                    Dim quotes As List(Of Quote) = CType(dr.Data, List(Of Quote))

                    ' Symbols are deduplicated before "$" is removed, then joined with commas and
                    ' URL-encoded. For example, "IBM", "IBM", "$SPX" becomes "IBM,SPX" before
                    ' encoding.
                    Dim l As List(Of String) = quotes.Select(Function(q) q.symbol).ToList

                    ResourcePath = String.Format("/market/ext/quotes.xml?symbols={0}", UrlEncode(String.Join(",", l.Distinct.ToArray).Replace("$", "")))

            End Select

            If postbackurl = True Then
                op = SignPostURL(ResourcePath)
            Else

                op = SignURLWithhost(ResourcePath, HostURL)

            End If

            Return op

        End Function

        Private Function GetSymbology(o As OrderBase) As String

            ' The orders path for the order's account; PlaceOrder and CancelOrder both sign a POST
            ' to it.
            Return String.Format("/accounts/{0}/orders.xml", o.accountID, "https://api.tradeking.com")

        End Function

        Friend Overrides Function PlaceOrder(o As Order) As Market.OrderProcessParameters

            ' The URL and headers come from this class. The request body comes from the base
            ' class's PlaceOrder result.
            Dim fx As OrderProcessParameters = SignPostURL(Me.GetSymbology(CType(o, OrderBase)))
            fx.Data = MyBase.PlaceOrder(o).Data
            Return fx

        End Function

        Friend Overrides Function CancelOrder(o As OrderBase) As Market.OrderProcessParameters

            ' As with PlaceOrder, the body comes from the base implementation and the signed POST
            ' is built here.
            Dim fx As OrderProcessParameters = SignPostURL(Me.GetSymbology(o))
            fx.Data = MyBase.CancelOrder(o).Data

            Return fx

        End Function

        ''' <summary>
        ''' The background-worker handler that performs one request synchronously. e.Cancel starts
        ''' as True and is cleared only when a non-empty reply arrives, so a failure of any kind
        ''' surfaces as a cancelled result. Every exception is swallowed.
        ''' </summary>
        Public Overrides Sub Services_DoWork_Thread(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
            Dim dr As Data.DataContainers.DataRouter = CType(e.Argument, Data.DataContainers.DataRouter)
            Dim s As Data.DataContainers.DataPoolManager.EnumServicesSubTypes = dr.ServicePath
            e.Cancel = True

            Dim callbackresponse As String = Nothing

            Dim hsync As New HttpHelperSync

            Try

                Dim headers As New WebHeaderCollection
                Dim w As OrderProcessParameters = Nothing

                Select Case s

                    Case EnumServicesSubTypes.Order_Que_Cancel, EnumServicesSubTypes.Order_Que
                        ' Order actions are marked as postbacks and sent with UploadStringSync;
                        ' every other service uses a GET below.
                        dr.DataRouterType = garleDor.Data.DataContainers.DataRouter.EnumDataRouterType.Postback

                        Select Case s
                            Case EnumServicesSubTypes.Order_Que

                                Dim ordr As Order = CType(dr.Data, Order)

                                ' When the order needs a current quote, the quote is refreshed
                                ' from the data manager before the order is built.
                                If ordr.RequiresCurrentQuote Then
                                    ordr.Quote.CopyFrom(Me.Master.DataManager.GetQuoteOrAdd(ordr.Quote))
                                End If

                                w = PlaceOrder(ordr)
                                callbackresponse = hsync.UploadStringSync(New Uri(w.URL), w.Data, w.Headers).Result
                                ordr = Nothing

                            Case EnumServicesSubTypes.Order_Que_Cancel

                                Dim o As OrderBase = CType(dr.Data, OrderBase)
                                ' A cancel always refreshes the order's quote before the request
                                ' is signed.
                                o.Quote.CopyFrom(Me.Master.DataManager.GetQuoteOrAdd(o.Quote))
                                w = CancelOrder(o)

                                callbackresponse = hsync.UploadStringSync(New Uri(w.URL), w.Data, w.Headers).Result
                                o = Nothing

                        End Select
                    Case Else

                        Try

                            ' Requests that are not orders are marked as callbacks. A result with
                            ' no URL is silently skipped.
                            dr.DataRouterType = garleDor.Data.DataContainers.DataRouter.EnumDataRouterType.CallBack
                            w = Me.GetURLBasedOnSubService(dr)

                            If w IsNot Nothing AndAlso w.URL <> Nothing Then
                                Dim gs As DataCompletedEventArgs = hsync.GetStringSyncUsingRequest(New Uri(w.URL), Nothing, w.Headers)

                                If gs IsNot Nothing Then
                                    callbackresponse = gs.Result
                                End If

                                gs = Nothing
                            End If
                        Catch
                            ' silent fail..
                        End Try

                End Select

                ' Fire off the response
                w = Nothing
                ' The HTTP helper is disposed before the reply is processed.
                hsync.Dispose()

                Try

                    ' An empty reply counts as no reply, just as Nothing does, and leaves e.Cancel
                    ' set.
                    If callbackresponse <> Nothing Then
                        e.Cancel = False

                        ProcessBrokerResponse(e, callbackresponse, dr, s)

                    End If

                Catch

                End Try

            Catch

            End Try

            dr = Nothing
            callbackresponse = Nothing
            hsync = Nothing

        End Sub

        Public Overrides Function DataResponseIsValid(e As String) As Boolean
            ' A reply is valid only if the base check passes and the exact text
            ' "<error>Success</error>" appears in it.
            Return MyBase.DataResponseIsValid(e) AndAlso e.Contains("<error>Success</error>")
        End Function

#End Region

#End Region

#Region "OAuth Functions"

        ''' <summary>
        ''' Used only for the asynchronous access-token download. Its completion is handled by
        ''' webClient_DataStringCompleted.
        ''' </summary>
        <NonSerialized()> _
        Private WithEvents webClient As New HttpHelper()

        Public Overrides Function GetAccessTokenURL(oauth_consumer_key As String, oauth_consumer_secret As String, oauth_request_token As String, oauth_token_secret As String, oauth_verifier As String) As String
            ' The URL is built by oauthClient from the values passed in, not from the stored
            ' properties.
            Return oauthClient.GetAccessTokenURL(oauth_consumer_key, oauth_consumer_secret, oauth_request_token, oauth_token_secret, oauth_verifier)
        End Function

        Public Overrides Function GetRequestTokenURL(oauth_consumer_key As String, oauth_consumer_secret As String) As String
            Return oauthClient.GetRequestTokenURL(oauth_consumer_key, oauth_consumer_secret)
        End Function

        ''' <summary>
        '''  for most brokers when recieving the access token they will positively state the account we are interacting with.
        ''' </summary>
        Public Overrides Sub GetAccessTokenAsync()
            ' The URL uses the stored request token, secret and verifier, so all three must be set
            ' first. The request is tagged RequestAccessToken, and that tag routes the reply to
            ' ProcessTokens.
            Dim url As String = Me.GetAccessTokenURL(Me.OAuth_Consumer_Key, Me.OAuth_Consumer_Secret, Me.OAuth_Token, Me.OAuth_Token_Secret, Me.OAuth_Verifier)
            webClient.DownloadStringAsync(New Uri(url), OAuthBase.EnumProcessPhase.RequestAccessToken)
        End Sub

        ''' <summary>
        ''' Built on first use and then reused.
        ''' </summary>
        Private _SupportedServicesMapping As List(Of ProviderServicesMap)

        ''' <summary>
        ''' The mapping is built once: the base mapping plus one entry for option strikes with a
        ''' fixed 3000 ms rate limit. Later calls return the same list instance.
        ''' </summary>
        Public Overrides Function GetSupportedServicesMapping() As List(Of ProviderServicesMap)
            If _SupportedServicesMapping Is Nothing Then

                _SupportedServicesMapping = MyBase.GetSupportedServicesMapping()

                Dim m As New ProviderServicesMap

                With m

                    .Services.Add(New ProviderServicesMapDetail(ProviderBase.EnumProviderServices.OptionStrikes, 1))
                    .RateLimit = TimeSpan.FromMilliseconds(3000)
                    .RateLimitIsEditable = False

                End With

                _SupportedServicesMapping.Add(m)

            End If

            Return _SupportedServicesMapping
        End Function

        Public Overrides Function GetAccessTokenRedirectURL(oauth_consumer_key As String, request_token As String) As String
            Return oauthClient.GetAccessTokenRedirectURL(oauth_consumer_key, request_token)
        End Function

        Private Sub webClient_DataStringCompleted(sender As Object, e As DataCompletedEventArgs) Handles webClient.DataStringCompleted

            ' Only the access-token phase is acted on; a reply tagged RequestToken is ignored.
            Select Case CType(e.UserState, OAuthBase.EnumProcessPhase)

                Case OAuthBase.EnumProcessPhase.RequestAccessToken
                    Me.ProcessTokens(e.Result)

                Case OAuthBase.EnumProcessPhase.RequestToken

            End Select

        End Sub

        ''' <summary>
        ''' Parses a query-string reply and stores the new token pair. A reply missing oauth_token,
        ''' or a missing key that throws in the lookup, adds an error instead. Completion is
        ''' reported as success only when Errors holds no errors at all, including any added before
        ''' this call.
        ''' </summary>
        Public Overrides Sub ProcessTokens(s As String)

            Try
                If s <> Nothing AndAlso s.Contains("oauth_token") Then

                    Dim d As Dictionary(Of String, String) = BrokersInternalBase.ParseQuerystring(s)

                    ' Success!  Now, store the keys!
                    Me.oauthClient.oauth_token = d("oauth_token")
                    Me.oauthClient.oauth_token_secret = d("oauth_token_secret")

                    ' Assigning through the properties writes the same values back into
                    ' oauthClient.
                    Me.OAuth_Token = Me.oauthClient.oauth_token
                    Me.OAuth_Token_Secret = Me.oauthClient.oauth_token_secret

                Else

                    Me.Errors.Add("Bad token request")

                End If
            Catch ex As Exception
                Me.Errors.Add("Bad token request")
            End Try

            MyBase.NotifyProcessTokensComplete(Not Me.Errors.HasErrors)

        End Sub

        Public Overrides Sub CancelPendingRequest()
            MyBase.CancelPendingRequest()
            ' The base class's pending work is cancelled before the token download.
            Me.webClient.InnerClient.CancelAsync()
        End Sub

        Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
            Get

                ' A new info object is created on every read.
                Dim ai As New Addin.AddinClassInfo With {.Title = "TradeKing", .UniqueGUID = 2}

                Return ai

            End Get
        End Property

#End Region

        Public Overrides ReadOnly Property Authentication As garleDor.Provider.Security.AuthenticationInfo
            Get

                ' A new object is returned on every read, with its method set to OAuthV2.
                Dim a As New garleDor.Provider.Security.Authentication_OAuthV2 With {.AuthenticationMethod = garleDor.Provider.Security.AuthenticationInfo.EnumAuthenticationMethod.OAuthV2}

                Return a
            End Get
        End Property

#Region "XmlString function"

        ''' <summary>
        ''' Loads the element's children into the given object and returns that same object. Load
        ''' errors are swallowed, so a partly filled object may come back.
        ''' </summary>
        Private Overloads Function ProcessXML(xf As XElement, e As EnumServicesSubTypes, AbstractObject As BaseAbstract) As BaseAbstract
            Try

                AbstractObject.LoadChildren(xf)
            Catch ex As Exception

            End Try
            Return CType(AbstractObject, BaseAbstract)

        End Function

        ''' <summary>
        ''' Builds a single model from one element according to the service type. Any type not
        ''' listed returns Nothing.
        ''' </summary>
        Private Function PopulateModels(xf As XElement, e As EnumServicesSubTypes, q As BaseAbstract) As Object

            Select Case e

                Case EnumServicesSubTypes.OptionExpiredatesRequest

                    Dim wr As OptionChainExpirationDate = CType(ProcessXML(xf, e, New OptionChainExpirationDate), OptionChainExpirationDate)
                    Try

                        ' The server reply lacks the request's symbol, temporary flag and owner
                        ' key, so they are copied from the request. A wrong request type is
                        ' ignored and leaves those fields unset.
                        Dim origin As OptionChainExpirationDateRequest = CType(q, OptionChainExpirationDateRequest)
                        wr.symbol = origin.symbol
                        wr.IsTempData = origin.IsTempData
                        wr.DataOwnerKey = origin.DataOwnerKey
                        ' add additional information the server has shaved away..
                        origin = Nothing
                    Catch

                    End Try
                    Return wr

                Case EnumServicesSubTypes.ProductLookupRequest

                    Return ProcessXML(xf, e, New ProductLookUp)

                Case EnumServicesSubTypes.AccountBalanceRequest
                    Return ProcessXML(xf, e, New Abstracts.AccountBalance)

                Case EnumServicesSubTypes.AccountList
                    Return ProcessXML(xf, e, New Account)

                Case EnumServicesSubTypes.AccountPositionsRequest
                    Dim w As AccountPosition = CType(ProcessXML(xf, e, New AccountPosition), AccountPosition)

                    Try
                        ' Product identifiers are loaded from the productId child on top of the
                        ' fields already loaded.
                        w.LoadChildren(xf.Element("productId"))
                    Catch

                    End Try

                    Return w

                Case EnumServicesSubTypes.Quote, EnumServicesSubTypes.Quote_Pending_Approval
                    Dim q2 As New Quote
                    Try

                        ' A reply containing the invalid-symbol message is marked for removal. The
                        ' <all> section is then skipped, while product and time data are still
                        ' loaded.
                        q2.MarkedForRemoval = xf.ToString.Contains("<errorMessage>Invalid Symbol</errorMessage>")

                        With q2
                            If Not .MarkedForRemoval Then .LoadChildren(xf.Element("all"))
                            .LoadChildren(xf.Element("product"))
                            .Load(xf.Element("dateTime"))
                        End With

                    Catch ex As Exception

                    End Try
                    Return q2

            End Select
            Return Nothing

        End Function

#End Region

#Region "Enumerations"

        ''' <summary>
        ''' Maps a chain type to the service's text. Both becomes "CALL_AND_PUT"; any other value
        ''' uses its enum name, so Call gives "Call".
        ''' </summary>
        Private Function ToTKChainType(gc As OptionChainBase.EnumchainType) As String
            Select Case gc
                Case OptionChainBase.EnumchainType.Both
                    Return "CALL_AND_PUT"
                Case Else
                    Return gc.ToString
            End Select
        End Function

#End Region

        Private Sub HandleStreamingDataReady(str As String) Handles MyBase.OnStreamingDataReady

            Dim dyn As Object = New System.Dynamic.ExpandoObject()
            dyn.Test = "What"

            dyn.AddAnyPropertyIWantTo = "Forget the BS"

        End Sub

#Region "Top List"
        ''' <summary>
        ''' Maps each top-list key to its display label. The keys are inserted into the toplists
        ''' path by GetURLBasedOnSubService, and each key appears only once, as Dictionary.Add
        ''' requires.
        ''' </summary>
        Public Function GetTopListEnumerations() As Dictionary(Of String, String) Implements ISupportEquityTopListEnumerations.GetTopListEnumerations

            Dim ndx As New Dictionary(Of String, String)

            With ndx

                .Add("toplosers", "Top Losers") 'Retrieves the top losers (stock price decreases)
                .Add("toppctlosers", "Top Percentage Losers") 'Retrieves the top percentage losers (stock price percent decreases)
                .Add("topvolume", "Top Volume") 'Retrieves the most traded stocks
                .Add("topactive", "Top Active") ' equities with the highest dollar value traded
                .Add("topgainers", "Top Gainers") 'Retrieves the top gainers (stock price increases)
                .Add("toppctgainers", "Top Percentage Gainers") 'Retrieves the top percentage gainers (stock price percent increases)
                .Add("topactivegainersbydollarvalue", "Top Percentage Gainers") 'Retrieves a combination of the most active stocks and the biggest gainers

            End With

            Return ndx

        End Function

#End Region

    End Class
End Namespace
