Namespace Provider

    ''' <summary>
    ''' The base of every data or broker provider the program talks to: its identity, its sign-in
    ''' (OAuth 1 keys and tokens, or another method), the background services it runs and the
    ''' requests the program sends it. A provider serves what it overrides; a request it does not
    ''' serve answers Request_Failed with "not supported".
    ''' </summary>
    <Serializable()> Public MustInherit Class ProviderBase : Inherits Abstracts.BaseAbstract : Implements Interfaces.IAddinClassInfo, IDisposable, IEqualityComparer(Of Abstracts.BaseAbstract)

        ''' <summary>
        ''' The names that share a value are aliases, so Quotes, MarketDataQuote and
        ''' SERVICE_PROVIDER_EQUITY_QUOTE all equal Quote (0), and a Select Case cannot tell them
        ''' apart. ToString on an aliased value may return any of its names. The numbers are written
        ''' out so that adding a name never shifts the others. A serialized
        ''' ProviderServicesMapDetail stores the value, so renumbering changes what a stored service
        ''' means.
        ''' </summary>
        Public Enum EnumProviderServices
            Quote = 0
            Quotes = Quote
            MarketDataQuote = Quote
            SERVICE_PROVIDER_EQUITY_QUOTE = Quote
            Quote_Broker_Based = 1
            Quote_Delayed = 2
            AccountList = 3
            SERVICE_PROVIDER_ACCOUNT_LIST = AccountList
            AccountBalances = 4
            SERVICE_PROVIDER_ACCOUNT_BALANCE = AccountBalances
            AccountPositions = 5
            SERVICE_PROVIDER_ACCOUNT_POSITION = AccountPositions
            AccountRemove = 6
            AccountMarketDataRequest = 7
            Charts = 8
            SERVICE_PROVIDER_CHARTSREQUEST = Charts
            OptionChains = 9
            OptionChainRequest = OptionChains
            SERVICE_PROVIDER_OPTION_CHAIN = OptionChains
            OptionChainExpirationDateRequest = 10
            SERVICE_PROVIDER_OPTION_CHAIN_EXPIRATION_DATES = OptionChainExpirationDateRequest
            OptionStrikes = 11
            OrderPlacement = 12
            OrderCancellation = 13
            Order_List_Request = 14
            Order_Que = 15
            Order_Que_Cancel = 16
            TopListItem = 17
            SERVICE_PROVIDER_EQUITY_LIST = TopListItem
            SERVICE_PROVIDER_NASDAQ_SPX = 18
            SubscriptionQuoteRealtime = 19
            SubscriptionQuoteLevel2 = 20
            SubscriptionQuoteRequestTypeSimulatorOnly = 21
            Authentication = 22
            Token_Refresh = 23
            ''' <summary>
            ''' Used by CustomProviderServicesMapDetail together with a CustomServiceKey; the key is
            ''' what RequestCustomService receives.
            ''' </summary>
            Request_Any_Custom_Service = 24
            FinancialApplicationNuke = 25
            FinancialApplicationsArchiveX = 26
            FinancialApplicationsLXX = 27
        End Enum

        ''' <summary>Which price types an order form offers.</summary>
        Public Enum EnumPriceTypesMode
            ''' <summary>
            ''' GetListOfOrderPriceTypes singles out only Conditional. Normal and both option modes
            ''' get the same four-type list unless a subclass overrides it.
            ''' </summary>
            Normal = 0
            Conditional = 1
            enum_PriceTypeMode_DefaultSingleOption = 2
            enum_PriceTypeMode_OptionLeg = 3
        End Enum

        ''' <summary>
        ''' Lets Dispose(True) run once. An override of Dispose(disposing) that never calls the base
        ''' leaves this False, so Dispose(True) would run again on each call.
        ''' </summary>
        Private _Disposed As Boolean

        ''' <summary>
        ''' Raised through NotifyProcessTokensComplete, synchronously on the caller's thread.
        ''' Listeners must be attached before GetAccessTokenAsync or ProcessTokens is called.
        ''' </summary>
        Public Event OnNotifyProcessTokensComplete(Success As Boolean)

#Region "Identity"

        ''' <summary>The provider's id (orders' BrokerID): the UniqueGUID of its catalogue entry.</summary>
        Public ReadOnly Property ProviderID As String
            Get
                ' AddinInfo is overridable and by default builds a new object on each read, so it
                ' is read once; the null check and UniqueGUID then use the same instance.
                Dim a = AddinInfo
                Return If(a Is Nothing, Nothing, a.UniqueGUID)
            End Get
        End Property

        Public Property KeyName As String

        ''' <summary>The provider's catalogue entry; by default named after KeyName.</summary>
        Public Overridable ReadOnly Property AddinInfo As Addin.AddinClassInfo Implements Interfaces.IAddinClassInfo.AddinInfo
            Get
                ' A new entry on every read, with Title and Tag both set to KeyName; while KeyName
                ' is Nothing, both are Nothing.
                Return New Addin.AddinClassInfo With {.Title = KeyName, .Tag = KeyName}
            End Get
        End Property

        Public Overridable ReadOnly Property Icon16 As ImageSource
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property IconBanner As ImageSource
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>True for a broker (it takes orders), False for a data-only provider.</summary>
        Public Overridable ReadOnly Property IsBroker As Boolean
            Get
                ' A broker subclass overrides this to return True.
                Return False
            End Get
        End Property

        Public Property HiddenOnLogonForm As Boolean

#End Region

#Region "What it supports"

        Public Property SupportsOptionsAdvancedOrders As Boolean
        Public Property SupportsEquityOptions As Boolean
        ''' <summary>
        ''' Only this flag and SupportsOrderMenu default to True; every other Supports flag starts
        ''' False.
        ''' </summary>
        Public Property SupportsDowSPNasdaqQuoteRequest As Boolean = True
        Public Property SupportsOrderRouting As Boolean
        Public Property SupportsAONOrders As Boolean
        Public Property SupportsOrderMenu As Boolean = True
        Public Property SupportsOptionSelectionViaCalendarToo As Boolean
        Public Property Supports_FIXML As Boolean
        Public Property DoesNotSupportEquityWeeklyOptions As Boolean
        ''' <summary>
        ''' Default index symbols; a provider that writes them another way sets its own.
        ''' </summary>
        Public Property QuoteDJI As String = "$DJI"
        Public Property QuoteNASD As String = "$COMPX"
        Public Property QuoteSPX As String = "$SPX"

        ''' <summary>True when the provider serves top lists (it implements ISupportEquityTopListEnumerations).</summary>
        Public Function SupportsEquityTopLists() As Boolean
            ' Decided by type, not by a flag: a subclass supports top lists by implementing the
            ' interface.
            Return TypeOf Me Is ISupportEquityTopListEnumerations
        End Function

        ''' <summary>
        ''' The price types an order form offers: the plain order types a broker takes for an order or
        ''' option form, every type but Invalid and NoType_Disabled for a conditional (program-run) order.
        ''' </summary>
        Public Overridable Function GetListOfOrderPriceTypes(e As EnumPriceTypesMode) As List(Of Abstracts.OrderBase.EnumPriceType)
            ' Enum.GetValues yields one entry per name, so an aliased price type would appear
            ' twice; Distinct keeps each value once.
            If e = EnumPriceTypesMode.Conditional Then
                Return [Enum].GetValues(GetType(Abstracts.OrderBase.EnumPriceType)).Cast(Of Abstracts.OrderBase.EnumPriceType).
                    Where(Function(t) t <> Abstracts.OrderBase.EnumPriceType.Invalid AndAlso t <> Abstracts.OrderBase.EnumPriceType.NoType_Disabled).Distinct.ToList
            End If
            ' A new list on each call, so a caller may change it without affecting later calls.
            Return New List(Of Abstracts.OrderBase.EnumPriceType) From {
                Abstracts.OrderBase.EnumPriceType.Market, Abstracts.OrderBase.EnumPriceType.Limit,
                Abstracts.OrderBase.EnumPriceType.STOP, Abstracts.OrderBase.EnumPriceType.Stop_Limit}
        End Function

        ''' <summary>The names of an enum the provider offers on forms; all by default.</summary>
        Public Overridable Function GetFilteredEnumTypeNames(e As Type) As String()
            ' Enum.GetNames throws ArgumentException when e is not an enum type.
            Return [Enum].GetNames(e)
        End Function

        ''' <summary>The background services and their rate limits; none by default.</summary>
        Public Overridable Function GetSupportedServicesMapping() As List(Of ProviderServicesMap)
            ' An empty list means the provider runs no background services; a subclass returns
            ' maps that hold its ProviderServicesMapDetail entries.
            Return New List(Of ProviderServicesMap)
        End Function

#End Region

#Region "Sign-in"

        Public Overridable ReadOnly Property Authentication As Security.AuthenticationInfo
            Get
                ' A new object on each read, reporting OAuth even though the URL methods below
                ' return Nothing by default.
                Return New Security.AuthenticationInfo With {.AuthenticationMethod = Security.AuthenticationInfo.EnumAuthenticationMethod.OAuth}
            End Get
        End Property

        ''' <summary>
        ''' Overridable so a provider can keep its credentials elsewhere; ProcessTokens writes
        ''' OAuth_Token and OAuth_Token_Secret through these properties.
        ''' </summary>
        Public Overridable Property OAuth_Consumer_Key As String
        Public Overridable Property OAuth_Consumer_Secret As String
        Public Overridable Property OAuth_Token As String
        Public Overridable Property OAuth_Token_Secret As String
        Public Overridable Property OAuth_Verifier As String
        Public Overridable Property Refresh_Token As String
        ''' <summary>The seconds the access token stays valid (from the token response).</summary>
        Public Property Token_Expires_in As Integer
        Public Property SkipsFirstAuthorizationProcess As Boolean
        Public Property RequiresSecureOAuthAccessTokenURL As Boolean
        Public Property ByPassGetTokenProcess As Boolean
        Public Property RequiresRefreshInterval As Boolean
        Public Property RefreshInterval As TimeSpan

        ''' <summary>The address that hands out a request token (OAuth 1); Nothing for a provider without one.</summary>
        Public Overridable Function GetRequestTokenURL(oauth_consumer_key As String, oauth_consumer_secret As String) As String
            Return Nothing
        End Function

        ''' <summary>The address that trades the verified request token for an access token; Nothing for a provider without one.</summary>
        Public Overridable Function GetAccessTokenURL(oauth_consumer_key As String, oauth_consumer_secret As String, oauth_request_token As String, oauth_token_secret As String, oauth_verifier As String) As String
            Return Nothing
        End Function

        ''' <summary>The page the user signs in on; Nothing for a provider without one.</summary>
        Public Overridable Function GetAccessTokenRedirectURL(oauth_consumer_key As String, request_token As String) As String
            Return Nothing
        End Function

        ''' <summary>Starts fetching the access token; a provider without OAuth is done at once.</summary>
        Public Overridable Sub GetAccessTokenAsync()
            ' Completes synchronously: OnNotifyProcessTokensComplete fires with True before this
            ' call returns.
            NotifyProcessTokensComplete(True)
        End Sub

        ''' <summary>Reads the tokens out of a token response ("oauth_token=..&amp;oauth_token_secret=..").</summary>
        Public Overridable Sub ProcessTokens(s As String)
            ' A Nothing response is treated as empty; that gives one empty pair, which the length
            ' check then skips.
            For Each pair In If(s, "").Split("&"c)
                ' A limit of 2 keeps any later '=' in the value: "oauth_token=a=b" yields the
                ' value "a=b". A pair without '=' has length 1 and is skipped.
                Dim kv = pair.Split({"="c}, 2)
                If kv.Length <> 2 Then Continue For
                ' The key is trimmed but matched case-sensitively; any other key is ignored.
                Select Case kv(0).Trim
                    ' UnescapeDataString decodes percent escapes, so "a%2Bb" becomes "a+b"; a
                    ' plain '+' stays '+' and is not read as a space.
                    Case "oauth_token" : OAuth_Token = Uri.UnescapeDataString(kv(1))
                    Case "oauth_token_secret" : OAuth_Token_Secret = Uri.UnescapeDataString(kv(1))
                End Select
            Next
            ' In Visual Basic, comparing a string with Nothing treats Nothing as "", so an empty
            ' token reports False as well. The loop only overwrites the keys it finds, so a token
            ' left from an earlier call also reports True.
            NotifyProcessTokensComplete(OAuth_Token <> Nothing)
        End Sub

        Public Sub NotifyProcessTokensComplete(Success As Boolean)
            RaiseEvent OnNotifyProcessTokensComplete(Success)
        End Sub

        Public Overridable Function RequestTokenRefresh() As ProviderDataResponse(Of Boolean)
            ' Default: Request_Failed with a "doesn't support token refresh" description, and Data
            ' False (Boolean's default).
            Return NotSupported(Of Boolean)("token refresh")
        End Function

        Public Overridable Function AuthenticateUsingCustomWorkflow() As Response.BasicResponse
            ' The returned response carries an error naming the provider; when KeyName is Nothing
            ' the text starts with " has no custom sign-in."
            Dim r As New Response.BasicResponse
            r.AddError(KeyName & " has no custom sign-in.")
            Return r
        End Function

#End Region

#Region "Life cycle"

        Public Overridable Sub Initialize()
            ' Clears the error list inherited from BaseAbstract. StartUp calls this, so an
            ' override of Initialize also runs at start-up.
            Errors.Clear()
        End Sub

        Public Overridable Sub StartUp()
            Initialize()
        End Sub

        ''' <summary>Drops the requests still waiting; a provider without a queue has none.</summary>
        Public Overridable Sub CancelPendingRequest()
            ' A provider with a request queue overrides this; the default only clears the errors.
            Errors.Clear()
        End Sub

        Public Overridable ReadOnly Property IsStreamingEquityQuotes As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable Function GetNextOrderID() As String
            ' A fresh GUID string on each call, 36 characters in the default "D" format; no
            ' counter or state is kept.
            Return Guid.NewGuid.ToString
        End Function

        ''' <summary>A disclaimer to show before trading; none by default.</summary>
        Public Overridable Function GetPreTradeDisclosureInfo() As PreTradeDisclosureInfo
            ' Nothing means no disclaimer. A PreTradeDisclosureInfo whose HTML and Url are both
            ' empty also reports RequiresCompliance False.
            Return Nothing
        End Function

        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The base only records disposal; subclasses release their own resources before or
            ' after calling this.
            _Disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The _Disposed check makes repeated Dispose calls run Dispose(True) once, provided
            ' overrides reach this base.
            If Not _Disposed Then Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' The provider is the comparer the engine merges its quote lists with (Distinct): two items
        ''' are one when IsTheSame says so, so a quote of the same symbol is asked for once.
        ''' </summary>
        Public Overloads Function Equals(x As Abstracts.BaseAbstract, y As Abstracts.BaseAbstract) As Boolean Implements IEqualityComparer(Of Abstracts.BaseAbstract).Equals
            ' Two Nothings are equal; exactly one Nothing is unequal, so IsTheSame is never called
            ' on or with Nothing.
            If x Is Nothing OrElse y Is Nothing Then Return x Is y
            Return x.IsTheSame(y)
        End Function

        Public Overloads Function GetHashCode(obj As Abstracts.BaseAbstract) As Integer Implements IEqualityComparer(Of Abstracts.BaseAbstract).GetHashCode
            ' The hash is the upper-cased symbol, so "msft" and "MSFT" hash alike. Items that are
            ' not Quote, or have no symbol, all hash to "", so Distinct compares each such pair
            ' through IsTheSame.
            Return If(TryCast(obj, Abstracts.Quote)?.symbol, "").ToUpperInvariant.GetHashCode
        End Function

#End Region

#Region "Requests"

        ''' <summary>
        ''' Shared by every default Request* method. Data is T's default (Nothing for lists, False
        ''' for Boolean). The message uses KeyName, or the type's name when KeyName is Nothing;
        ''' KeyName "Demo" and What "quotes" give "Demo doesn't support quotes."
        ''' </summary>
        Protected Function NotSupported(Of T)(What As String) As ProviderDataResponse(Of T)
            Return New ProviderDataResponse(Of T)(Nothing, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed, String.Format("{0} doesn't support {1}.", If(KeyName, Me.GetType.Name), What))
        End Function

        ''' <summary>
        ''' Each request method below answers Request_Failed by default; a provider overrides only
        ''' those it serves and leaves the rest failing.
        ''' </summary>
        Public Overridable Function RequestAccountList() As ProviderDataResponse(Of IEnumerable(Of Abstracts.Account))
            Return NotSupported(Of IEnumerable(Of Abstracts.Account))("account lists")
        End Function

        Public Overridable Function RequestAccountBalance(e As String) As ProviderDataResponse(Of IEnumerable(Of Abstracts.AccountBalance))
            Return NotSupported(Of IEnumerable(Of Abstracts.AccountBalance))("account balances")
        End Function

        Public Overridable Function RequestAccountPositions(e As String) As ProviderDataResponse(Of IEnumerable(Of Abstracts.AccountPosition))
            Return NotSupported(Of IEnumerable(Of Abstracts.AccountPosition))("account positions")
        End Function

        Public Overridable Function RequestEquityQuotes(l As IEnumerable(Of Abstracts.Quote)) As ProviderDataResponse(Of IEnumerable(Of Abstracts.Quote))
            Return NotSupported(Of IEnumerable(Of Abstracts.Quote))("quotes")
        End Function

        Public Overridable Function RequestEquityTopList(ListOfTopListKeys As IEnumerable(Of String)) As ProviderDataResponse(Of IEnumerable(Of Abstracts.EquityTopListQuote))
            Return NotSupported(Of IEnumerable(Of Abstracts.EquityTopListQuote))("top lists")
        End Function

        Public Overridable Function RequestOptionChain(e As Abstracts.OptionChainRequest) As ProviderDataResponse(Of IEnumerable(Of Abstracts.OptionChain))
            Return NotSupported(Of IEnumerable(Of Abstracts.OptionChain))("option chains")
        End Function

        Public Overridable Function RequestOptionChainExpirationDates(e As Abstracts.OptionChainExpirationDateRequest) As ProviderDataResponse(Of IEnumerable(Of Abstracts.OptionChainExpirationDate))
            Return NotSupported(Of IEnumerable(Of Abstracts.OptionChainExpirationDate))("option expiration dates")
        End Function

        Public Overridable Function RequestOrderList(e As String) As ProviderDataResponse(Of IEnumerable(Of Abstracts.OrderList))
            Return NotSupported(Of IEnumerable(Of Abstracts.OrderList))("order lists")
        End Function

        Public Overridable Function RequestOrderPlacement(e As Abstracts.Order) As ProviderDataResponse(Of Abstracts.OrderList)
            Return NotSupported(Of Abstracts.OrderList)("order placement")
        End Function

        Public Overridable Function RequestOrderCancel(e As Abstracts.OrderList) As ProviderDataResponse(Of Abstracts.OrderList)
            Return NotSupported(Of Abstracts.OrderList)("order cancellation")
        End Function

        Public Overridable Function RequestChartData(fr As Data.HistQuoteDataBaseRequest) As ProviderDataResponse(Of Data.HistoricalDataPointChain)
            Return NotSupported(Of Data.HistoricalDataPointChain)("chart data")
        End Function

        Public Overridable Function RequestCustomService(CustomServiceKey As String) As ProviderDataResponse(Of Boolean)
            ' The key goes into the message; a Nothing key leaves the message ending in "the
            ' service ".
            Return NotSupported(Of Boolean)("the service " & CustomServiceKey)
        End Function

        Public Overridable Function RequestStreamingEquityQuotes(l As IEnumerable(Of Abstracts.Quote)) As ProviderDataResponse(Of IEnumerable(Of Generics.StreamingObject(Of Abstracts.Quote)))
            ' A provider that overrides this should also override IsStreamingEquityQuotes, which
            ' stays False otherwise.
            Return NotSupported(Of IEnumerable(Of Generics.StreamingObject(Of Abstracts.Quote)))("streaming quotes")
        End Function

        Public Overridable Function RequestStreamingLimitOrderBook(l As IEnumerable(Of Abstracts.LimitOrderBook)) As ProviderDataResponse(Of IEnumerable(Of Generics.StreamingObject(Of Abstracts.LimitOrderBook)))
            Return NotSupported(Of IEnumerable(Of Generics.StreamingObject(Of Abstracts.LimitOrderBook)))("streaming order books")
        End Function

#End Region

    End Class

End Namespace
