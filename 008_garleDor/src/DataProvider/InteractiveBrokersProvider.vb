' Adapts the IBApi client to the application's broker model. It translates quotes, orders,
' statuses, bar sizes and durations between the two, and builds request routes keyed by numeric
' symbol ids. Market data, balances and accounts follow a poll cycle. A Request method drains a
' per-type queue that the client's OnDataReceived event fills, and when nothing is waiting it
' sends a new request whose answer is returned on a later call. A symbol mapping file links alias
' names to stored contract fields and to generated future local symbols; it is loaded at
' construction, at startup and before connecting, and reloaded when the file changes. The
' constructor creates the client and links it back to this provider, so the client exists before
' any request.
Imports IBApi
Imports garleDor.OAuth
Imports System.Reactive.Linq
Imports garleDor.Abstracts
Imports garleDor.Data
Imports garleDor.Data.DataContainers
Imports garleDor.Provider
Imports garleDor.Interfaces

Namespace DataProvider
    <Serializable()>
    Public NotInheritable Class InteractiveBrokersProvider
        Inherits BrokersInternalBase
        Implements IBrokerHaveSpecialPreLogonInfoToGather

        ''' <summary>
        ''' Created in the constructor, and recreated by AuthenticateUsingCustomWorkflow and
        ''' GetPreLogonUI if it is missing. It is declared WithEvents so that ToDataType can handle
        ''' its OnDataReceived event.
        ''' </summary>
        Private WithEvents ibClient As IBClient

        ''' <summary>
        ''' Only the first letter of each name is used, giving the unit letters S, D, W, M and Y
        ''' that ToHistoryDuration appends to its count.
        ''' </summary>
        Enum EnumDuration
            Seconds
            Day
            Week
            Month
            Year
        End Enum

        ''' <summary>
        ''' ToOrderStatus matches these names against the broker's status text, ignoring case. NA is
        ''' the fallback when the text matches none of them.
        ''' </summary>
        Enum EnumIBOrderStatus
            PendingSubmit
            PendingCancel
            PreSubmitted
            Submitted
            ApiCanceled
            ApiPending
            Cancelled
            Filled
            Inactive
            NA
        End Enum

        ''' <summary>
        ''' Each name becomes a bar size string by turning underscores into spaces and trimming, so
        ''' _30_secs yields 30 secs and _1_hour yields 1 hour.
        ''' </summary>
        Enum EnumValidBarSizes
            _1_secs
            _5_secs
            _10_secs
            _15_secs
            _30_secs
            _1_min
            _2_mins
            _3_mins
            _5_mins
            _10_mins
            _15_mins
            _20_mins
            _30_mins
            _1_hour
            _2_hours
            _3_hours
            _4_hours
            _8_hours
            _1_day
            _1_week
            _1_month
        End Enum

        ''' <summary>
        ''' SecType
        ''' </summary>
        Enum enumSecType
            ''' <summary>
            ''' The only value LocalizeLocalSymbol accepts in the second field of a helper pattern.
            ''' Any other text fails the parse, and the pattern then yields Nothing.
            ''' </summary>
            FUT
        End Enum

        ''' <summary>
        ''' Maps each known quote to the numeric id used in request routes. Lookups compare the
        ''' quote's symbol through CommonShared.StringEquals, and a symbol that is absent yields id
        ''' 0 or a Nothing result.
        ''' </summary>
        Private SymbolSearches As New Dictionary(Of Quote, Integer)
        ''' <summary>
        ''' Symbols in this list are removed from the quote list before the search step, so they
        ''' never trigger a symbol search.
        ''' </summary>
        Private BADSymbolSearches As New List(Of String)

        ''' <summary>
        ''' Built once by GetSupportedServicesMapping and returned as is on later calls.
        ''' </summary>
        Private _SupportedServicesMapping As List(Of ProviderServicesMap)
        Dim _AddinClassInfo As Addin.AddinClassInfo

        ''' <summary>
        ''' Alias mappings read from the mapping file. ToQuote and ToContract both take the last
        ''' matching entry, so later entries in the file override earlier ones.
        ''' </summary>
        Private _SymbolMappings As New List(Of SymbolMapping)

        ''' <summary>
        ''' One queue per full type name of the received objects. ToDataType fills it and
        ''' GetDataFromRealTimeQueueStorage drains it, so a key matches only when the runtime type
        ''' of the queued object equals the type requested.
        ''' </summary>
        Private RealTimeDataQueue As New System.Collections.Concurrent.ConcurrentDictionary(Of String, System.Collections.Concurrent.ConcurrentQueue(Of SuperBaseAbstract))

        Public Overrides Sub StartUp()
            LoadSymbolConversionMap()

            'if have special cases then I need it loaded before connecting.
        End Sub

        ''' <summary>
        ''' Reads the mapping file from the process directory. If it cannot be read, a sample FUT
        ''' mapping is written and saved so the file exists for the watcher below. Otherwise the
        ''' list is replaced by the file's entries. Exceptions are swallowed, and an error mid-read
        ''' keeps the previous entries.
        ''' </summary>
        Private Sub LoadSymbolConversionMap()
            ' The same file name is resolved against the process directory both for reading and
            ' for the watcher path below.
            Const SymbolConversionMap As String = "InteractiveBrokers.SymbolMappings.xml"
            Try
                Dim res = Master.Applications.io.loadStoreAsXML(SymbolConversionMap, Addin.AddInSystemInfoApplication.EnumSubDirectory.Process_Dir, Me)
                If (res Is Nothing) Then
                    Dim SM As New SymbolMapping
                    Dim test As New IBApi.Contract
                    SM.AliasSymbolName = "MyCustomSymbolName"
                    With test
                        .SecType = "FUT"
                        .Exchange = "GLOBEX"
                        .Currency = "USD"
                        .LocalSymbol = "ESU6"
                    End With
                    SM.AppendDataObject(test)
                    _SymbolMappings.Add(SM)

                    Master.Applications.IO.SaveStore(SymbolConversionMap, Addin.AddInSystemInfoApplication.EnumSubDirectory.Process_Dir, _SymbolMappings)
                Else
                    Dim newMappings As New List(Of SymbolMapping)
                    ' The first element under the document holds the list. Each of its children is
                    ' one mapping, and that child's first element holds the contract fields, which
                    ' are loaded into a fresh IBApi.Contract.
                    Dim T = res.Document.Elements.FirstOrDefault
                    ' A document with no elements leaves newMappings empty, so the list is cleared
                    ' rather than kept.
                    If T Is Nothing = False Then
                        For Each itm In T.Elements
                            Dim MySBA As New SymbolMapping(itm)
                            MySBA.DataObject = New IBApi.Contract
                            MySBA.Load(itm.Elements.First, MySBA.DataObject)
                            newMappings.Add(MySBA)
                        Next
                    End If
                    _SymbolMappings = newMappings
                End If
            Catch ex As Exception
            End Try

            ' Watcher setup is kept apart from loading, so a failed read still gets a watcher as
            ' long as the file exists. If the file does not exist here, no watcher is created
            ' until a later call finds it.
            Try
                Dim p = Master.Applications.IO.GetFullFilePath(SymbolConversionMap, Addin.AddInSystemInfoApplication.EnumSubDirectory.Process_Dir)
                If IO.File.Exists(p) = True Then
                    ' Only one watcher is ever created; later reloads, including those the watcher
                    ' itself triggers, skip this block.
                    If watcher Is Nothing = True Then
                        Try
                            watcher = New System.IO.FileSystemWatcher
                            Dim s = New IO.FileInfo(p)
                            watcher.Path = s.Directory.FullName
                            watcher.Filter = s.Name
                            ' Attribute and access changes are added to the default filter, so
                            ' touching or reading the file may also trigger a reload.
                            watcher.NotifyFilter = watcher.NotifyFilter Or
                       IO.NotifyFilters.FileName Or
                       IO.NotifyFilters.Attributes Or
                       IO.NotifyFilters.LastWrite Or
                       IO.NotifyFilters.LastAccess
                            ' From here on, Changed events call LoadSymbolConversionMap on a
                            ' thread-pool thread, not on the threads that call ToQuote and
                            ' ToContract.
                            watcher.EnableRaisingEvents = True
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub
        Private WithEvents watcher As IO.FileSystemWatcher
        ''' <summary>
        ''' Each Changed event reloads the whole file. A single save can raise several events, and
        ''' each one causes a full reload.
        ''' </summary>
        Private Sub watcher_Changed(sender As Object, e As IO.FileSystemEventArgs) Handles watcher.Changed
            LoadSymbolConversionMap()
        End Sub

        ''' <summary>
        ''' Intervals not listed fall back to the 5 mins default, and Monthly_30 and Yearly_364 both
        ''' map to 1 month. For example, MiniTick_15 selects _15_mins, which is returned as 15 mins.
        ''' </summary>
        Friend Function ToHistoryBarSize(ByVal interval As HistQuoteDataBaseRequest.EnumBarInterval) As String
            Dim res As EnumValidBarSizes = EnumValidBarSizes._5_mins
            Select Case interval
                Case HistQuoteDataBaseRequest.EnumBarInterval.Daily_1
                    res = EnumValidBarSizes._1_day
                Case HistQuoteDataBaseRequest.EnumBarInterval.Weekly_7
                    res = EnumValidBarSizes._1_week
                Case HistQuoteDataBaseRequest.EnumBarInterval.Monthly_30, HistQuoteDataBaseRequest.EnumBarInterval.Yearly_364
                    res = EnumValidBarSizes._1_month
                Case HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_15
                    res = EnumValidBarSizes._15_mins
                Case HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_30
                    res = EnumValidBarSizes._30_mins
                Case HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_5
                    res = EnumValidBarSizes._5_mins
                Case HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_3
                    res = EnumValidBarSizes._3_mins
                Case HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_1
                    res = EnumValidBarSizes._1_min
                    'seconds
                Case HistQuoteDataBaseRequest.EnumBarInterval.Seconds_1
                    res = EnumValidBarSizes._1_secs
                Case HistQuoteDataBaseRequest.EnumBarInterval.Seconds_5
                    res = EnumValidBarSizes._5_secs
                Case HistQuoteDataBaseRequest.EnumBarInterval.Seconds_10
                    res = EnumValidBarSizes._10_secs
                Case HistQuoteDataBaseRequest.EnumBarInterval.Seconds_15
                    res = EnumValidBarSizes._15_secs
                Case HistQuoteDataBaseRequest.EnumBarInterval.Seconds_30
                    res = EnumValidBarSizes._30_secs
                Case HistQuoteDataBaseRequest.EnumBarInterval.Hourly_60
                    res = EnumValidBarSizes._1_hour
            End Select
            Return res.ToString.Replace("_", " ").Trim
        End Function

        ''' <summary>
        ''' Wraps the error message in a new DataRouter with the same service path and router type.
        ''' It carries over the original request object, so the failure stays tied to the request
        ''' that caused it.
        ''' </summary>
        Friend Overrides Function ProcessXMLError(ByVal e As DataContainers.DataPoolManager.EnumServicesSubTypes, ByVal Message As String, ByVal dr As DataRouter) As Object
            Dim DR2 = New DataRouter(dr.ServicePath, Message, dr.DataRouterType, True)
            DR2.OriginalRequestObject = dr.OriginalRequestObject
            Return DR2
        End Function

        ''' <summary>
        ''' Fills an OrderList from the three IBApi objects. The status text goes through
        ''' ToOrderStatus and the contract through ToQuote and its mapping lookup. AuxPrice is taken
        ''' as the stop price, and the action and order type go through the inverse converters.
        ''' </summary>
        Public Function ToOrderList(ByVal order As IBApi.Order, c As IBApi.Contract, s As IBApi.OrderState) As Abstracts.OrderList
            Dim ol As New Abstracts.OrderList

            With ol

                .orderStatus = ToOrderStatus(s.Status)
                .accountID = order.Account
                .clientOrderId = order.ClientId
                .orderId = order.OrderId
                .allOrNone = order.AllOrNone

                .Quote = ToQuote(c)
                .limitPrice = order.LmtPrice
                .stopPrice = order.AuxPrice
                .orderAction = ConvertToOrderAction(order.Action)

                .priceType = ToOrderPriceType(order.OrderType)
            End With

            Return ol

        End Function
        ''' <summary>
        ''' Builds a duration string made of a count, a space and a unit letter. Current_Day_1 and
        ''' Previous_Day_25000 always give 1 D. For other span names, the last underscore part with
        ''' every lowercase s removed picks the unit, and the earlier parts joined together give the
        ''' count; a name shaped like 3_Months would give 3 M. Failed parses fall back to Day and a
        ''' count of 1.
        ''' </summary>
        Friend Overloads Function ToHistoryDuration(ByVal f As HistQuoteDataBaseRequest) As String
            Dim TimeFrame As HistQuoteDataBaseRequest.EnumBarTimeSpan = f.Time_Span
            Dim value As Integer
            Dim nameval As String = TimeFrame.ToString.Split("_").Last.Replace("s", "")
            Dim dur As EnumDuration
            Select Case TimeFrame
                Case HistQuoteDataBaseRequest.EnumBarTimeSpan.Current_Day_1, HistQuoteDataBaseRequest.EnumBarTimeSpan.Previous_Day_25000
                    value = 1
                    dur = EnumDuration.Day
                Case Else
                    Try
                        dur = CType([Enum].Parse(EnumDuration.Week.GetType, nameval), EnumDuration)
                    Catch ex As Exception
                        dur = EnumDuration.Day
                    End Try
                    Try
                        value = CInt(TimeFrame.ToString.Substring(0, TimeFrame.ToString.LastIndexOf("_")).Replace("_", ""))
                    Catch ex As Exception
                        value = 1
                    End Try
            End Select
            ' Intervals under one minute replace the result with the whole request length in
            ' seconds, rounded down. A request spanning two hours becomes 7200 S, whatever the
            ' span name said.
            Dim tspan As TimeSpan = HistoricalDataPointChain.IntervalToTimeSpan(f.Interval)
            If tspan.TotalMinutes < 1 Then
                Dim ttspan = f.EndTime.Subtract(f.StartTime).Duration
                dur = EnumDuration.Seconds
                value = Math.Floor(ttspan.TotalSeconds)
            End If
            Return value & " " & dur.ToString.Substring(0, 1)
        End Function

        ''' <summary>
        ''' Only the bar interval enum gets its names back. Any other type gets a single-element
        ''' array instead of names.
        ''' </summary>
        Public Overrides Function GetFilteredEnumTypeNames(ByVal e As Type) As String()
            If e Is GetType(HistQuoteDataBaseRequest.EnumBarInterval) Then
                Return (From en As HistQuoteDataBaseRequest.EnumBarInterval In [Enum].GetValues(GetType(HistQuoteDataBaseRequest.EnumBarInterval)) Select [Enum].GetName(e, en)).ToArray
            Else
                Return "".Split
            End If
        End Function

        ''' <summary>
        ''' Unparseable or unknown status text ends up as NA and is reported as Pending, the same as
        ''' the explicit pending states. ApiCanceled and Cancelled both become Canceled.
        ''' </summary>
        Friend Shared Function ToOrderStatus(ByVal status As String) As OrderBase.EnumOrderStatus
            Dim s As EnumIBOrderStatus = EnumIBOrderStatus.NA
            Try
                s = CType([Enum].Parse(EnumIBOrderStatus.ApiCanceled.GetType, status, True), EnumIBOrderStatus)
            Catch
            End Try
            Select Case s
                Case EnumIBOrderStatus.ApiCanceled
                    Return OrderBase.EnumOrderStatus.Canceled
                Case EnumIBOrderStatus.Cancelled
                    Return OrderBase.EnumOrderStatus.Canceled
                Case EnumIBOrderStatus.Filled
                    Return OrderBase.EnumOrderStatus.Executed
                Case EnumIBOrderStatus.Inactive
                    Return OrderBase.EnumOrderStatus.Held
                Case EnumIBOrderStatus.PendingCancel
                    Return OrderBase.EnumOrderStatus.Pending_Cancelation
                Case EnumIBOrderStatus.ApiPending, EnumIBOrderStatus.PendingSubmit, EnumIBOrderStatus.PreSubmitted
                    Return OrderBase.EnumOrderStatus.Pending
                Case EnumIBOrderStatus.Submitted
                    Return OrderBase.EnumOrderStatus.Working
                Case Else
                    Return OrderBase.EnumOrderStatus.Pending
            End Select
        End Function

        ''' <summary>
        ''' Prices of zero or less are not copied, so the IBApi defaults stay in place. ToTDON gives
        ''' Nothing for actions outside the buy and sell groups.
        ''' </summary>
        Friend Shared Function ToOrder(e As Abstracts.Order) As IBApi.Order
            Dim res As New IBApi.Order()
            With res
                .Action = ToTDON(e.orderAction)
                .OrderType = ConvertOrderType(e.priceType)
                .TotalQuantity = e.orderedQuantity
                If (e.limitPrice > 0) Then .LmtPrice = e.limitPrice
                If (e.stopPrice > 0) Then .AuxPrice = e.stopPrice
                .AllOrNone = e.allOrNone
                .Account = e.accountID
            End With
            Return res
        End Function

        ''' <summary>
        ''' Prefixes every occurrence of xmlns, including any inside values or text, so namespace
        ''' declarations no longer take effect when the text is parsed.
        ''' </summary>
        Private Function FixXmlns(ByVal text As String) As String
            Return text.Replace("xmlns", "XXXXX_xmlns")
        End Function

        ''' <summary>
        ''' The same 100 ms applies to every service type; GetSupportedServicesMapping turns it into
        ''' the rate limit of each service it adds.
        ''' </summary>
        Protected Overrides Function MinRequestTime(t As DataProviderBaseExtension.EnumServicesTypes) As Integer
            Return 100
        End Function
        ''' <summary>
        ''' Passes the inherited APIHost as the host argument.
        ''' </summary>
        Public Overrides Function GetURLBasedOnSubService(ByVal dr As DataRouter) As Market.OrderProcessParameters
            Return GetURLBasedOnSubService(dr, APIHost)
        End Function
        ''' <summary>
        ''' Its numeric value is what RequestCustomService converts the key to and stores in
        ''' CustomServicePathID.
        ''' </summary>
        Private Enum EnumCustomService
            SymbolUpdate = 1
        End Enum

        ''' <summary>
        ''' Expired options become OPTIONEXP followed by the symbol, and other options use their
        ''' option symbology. Indexes get a leading dollar sign, and the composite names are
        ''' replaced by a dollar sign plus QuoteNASD, which the constructor sets to COMP. Any
        ''' exception returns ERRORSYMBOL.
        ''' </summary>
        Private Function ToBrokerSymbology(q As Quote) As String
            Dim res As String
            Try
                Select Case q.type
                    Case Quote.Enumtype.Option
                        If q.OptionIsExpired = True Then
                            res = "OPTIONEXP" & q.symbol
                        Else
                            res = String.Format("underlying={0}&expiration={1}-{2}-{3}&type={4}&strike={5}", q.optionUnderlier, q.expirationYear, q.expirationMonth, q.expirationDay, q.OptionType.ToString, q.strikePrice)

                            res = q.ToOptionSymbology
                        End If
                    Case Quote.Enumtype.Index
                        res = If(q.symbol.StartsWith("$") = True, q.symbol, "$" & q.symbol)
                        Select Case res
                            Case "$COMPX", "$COMP"
                                res = "$" & QuoteNASD
                        End Select
                    Case Else
                        res = q.symbol
                End Select

            Catch ex As Exception
                res = "ERRORSYMBOL"
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Callers strip dollar signs before encoding, so ids and search prefixes reach the route
        ''' without them.
        ''' </summary>
        Private Function EncodeUrl(ByVal s As String) As String

            Return garleDor.OAuth.OAuthBase.UrlEncode(s)
        End Function

        ''' <summary>
        ''' Chooses a route for the router's service path, using SymbolSearches to turn symbols into
        ''' numeric ids. When an underlier or chart symbol has no id yet, GetQuoteOrAdd is called
        ''' instead of building a route, which puts the symbol into the data layer so that a later
        ''' call can proceed. Type tags and symbols are recorded in dr.AdditionalParameters.
        ''' </summary>
        Public Overloads Function GetURLBasedOnSubService(ByVal dr As DataRouter, ByVal HostURL As String) As Market.OrderProcessParameters
            Dim is_post As Boolean = False
            Dim objr As String = Nothing
            Dim res As New Market.OrderProcessParameters
            Select Case dr.ServicePath
                Case DataContainers.DataPoolManager.EnumServicesSubTypes.Custom_Request_Route
                    Select Case CType(dr.CustomServicePathID, EnumCustomService)
                        Case EnumCustomService.SymbolUpdate
                            ' Joins the distinct ids of all known symbols; for example, ids 12 and
                            ' 40 give the list 12,40 before encoding.
                            objr = String.Format("/v1/symbols?ids={0}", EncodeUrl(String.Join(",", SymbolSearches.Select(Function(s) s.Value).Distinct.ToArray).Replace("$", "")))

                            dr.AdditionalParameters.Add("Type", "symbols")

                    End Select
                Case DataContainers.DataPoolManager.EnumServicesSubTypes.Token_Refresh
                    'needed?
                Case DataContainers.DataPoolManager.EnumServicesSubTypes.ProductLookupRequest
                    Dim p = CType(dr.Data, ProductLookUpRequest)
                    dr.OriginalRequestObject = p
                    objr = ProductLookup(p.company, p.Type.ToString)
                    Return res
                Case DataContainers.DataPoolManager.EnumServicesSubTypes.OptionChainRequest
                    Dim requestedChain = CType(dr.Data, OptionChainBase)

                    Dim ocr = CType(dr.OriginalRequestObject, OptionChainRequest)


                    ' A default KeyValuePair has a Nothing key, which the check below treats as an
                    ' unknown underlier.
                    Dim smb As KeyValuePair(Of Quote, Integer)
                    If SymbolSearches.Any(Function(u) Abstracts.CommonShared.StringEquals(u.Key.symbol, ocr.optionUnderlier)) Then
                        smb = SymbolSearches.Where(Function(u) Abstracts.CommonShared.StringEquals(u.Key.symbol, ocr.optionUnderlier)).FirstOrDefault
                    End If

                    If smb.Key Is Nothing Then
                        Master.Applications.Data.GetQuoteOrAdd(ocr.optionUnderlier)
                    Else
                        objr = String.Format("/v1/symbols/{0}/options", smb.Value)
                    End If
                Case DataContainers.DataPoolManager.EnumServicesSubTypes.OptionExpiredatesRequest
                    Dim ocr = CType(dr.OriginalRequestObject, OptionChainExpirationDateRequest)
                    'optionUnderlier=IBM&yearMonth=2017/03
                    Dim smb As KeyValuePair(Of Quote, Integer)
                    If SymbolSearches.Any(Function(u) Abstracts.CommonShared.StringEquals(u.Key.symbol, ocr.optionUnderlier)) Then
                        smb = SymbolSearches.Where(Function(u) Abstracts.CommonShared.StringEquals(u.Key.symbol, ocr.optionUnderlier)).FirstOrDefault
                    End If

                    If smb.Key Is Nothing Then
                        Master.Applications.Data.GetQuoteOrAdd(ocr.optionUnderlier)
                    Else
                        objr = String.Format("/v1/symbols/{0}/options", smb.Value)
                    End If
                ' Here dr.Data is indexed and its first element is taken as the account id, while
                ' the list, balance and position routes below format dr.Data itself.
                Case DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que
                    objr = String.Format("/v1/accounts/{0}/orders", dr.Data(0))
                    is_post = True
                Case DataContainers.DataPoolManager.EnumServicesSubTypes.AccountList
                    objr = "/v1/accounts"

                Case DataContainers.DataPoolManager.EnumServicesSubTypes.OrderListRequest
                    objr = String.Format("/v1/accounts/{0}/orders", dr.Data)

                Case DataContainers.DataPoolManager.EnumServicesSubTypes.AccountBalanceRequest
                    objr = String.Format("/v1/accounts/{0}/balances", dr.Data)
                Case DataContainers.DataPoolManager.EnumServicesSubTypes.AccountPositionsRequest
                    objr = String.Format("/v1/accounts/{0}/positions", dr.Data)
                ' Each call resolves at most one unknown symbol. The first unsearched symbol is
                ' sent alone to the search route, or to the option route of its underlier. Only
                ' when every requested symbol already has an id is the combined quotes route
                ' built.
                Case DataContainers.DataPoolManager.EnumServicesSubTypes.Quote, DataContainers.DataPoolManager.EnumServicesSubTypes.Quote_Pending_Approval
                    Dim lst As List(Of String)
                    lst = CType(dr.Data, List(Of Quote)).Select(Function(q2) q2.symbol).ToList
                    'All with initial symbol loading funnels here 
                    lst = lst.Except(BADSymbolSearches, StringComparer.InvariantCultureIgnoreCase).ToList
                    ' These are the symbols without an id, compared ignoring case. Known bad
                    ' symbols were removed above, so they never reach the search.
                    Dim nl = lst.Except(SymbolSearches.Select(Function(s) s.Key.symbol).ToList, StringComparer.InvariantCultureIgnoreCase).ToList
                    'now comes the initial symbol search process
                    If nl.Count > 0 Then
                        ' Builds the search text from the first unknown symbol alone, removes
                        ' dollar signs and then encodes it.
                        Dim f = EncodeUrl(String.Join(",", New String() {New String(nl.First.ToArray)}).Replace("$", ""))
                        ' Option symbols are not searched directly because the route needs their
                        ' underlier's id. If that id is missing, the underlier is added to the
                        ' data layer for a later call.
                        If Quote.IsOptionSymbology(f) Then
                            Dim q = New Quote(f)

                            Dim smb As KeyValuePair(Of Quote, Integer)
                            If SymbolSearches.Any(Function(u) Abstracts.CommonShared.StringEquals(u.Key.symbol, q.optionUnderlier)) Then
                                smb = SymbolSearches.Where(Function(u) Abstracts.CommonShared.StringEquals(u.Key.symbol, q.optionUnderlier)).FirstOrDefault
                            End If


                            If smb.Key Is Nothing = True Then
                                Master.Applications.Data.GetQuoteOrAdd(q.optionUnderlier)
                            Else
                                objr = String.Format("/v1/symbols/{0}/options", smb.Value)
                                dr.AdditionalParameters.Add("Type", "option")
                                dr.AdditionalParameters.Add("Symbol", f)
                            End If
                        Else
                            objr = String.Format("/v1/symbols/search?prefix={0}&offset=0", f)
                            dr.AdditionalParameters.Add("Type", "search")
                            dr.AdditionalParameters.Add("Symbol", f)
                        End If
                    Else
                        ' Only ids whose quote symbol appears in the requested list are sent. Here
                        ' lst.Contains compares case-sensitively, unlike the comparisons above.
                        objr = String.Format("/v1/markets/quotes?ids={0}", EncodeUrl(String.Join(",", SymbolSearches.Where(Function(p) lst.Contains(p.Key.symbol)).Select(Function(s) s.Value).Distinct.ToArray).Replace("$", "")))

                        dr.AdditionalParameters.Add("Type", "quotes")
                    End If

                    lst = Nothing

                ' Chart routes need the symbol's id. Start and end times are written in sortable
                ' format with a fixed -5:00 offset appended, and the interval goes through
                ' ToCandleInterval.
                Case DataContainers.DataPoolManager.EnumServicesSubTypes.ChartsRequest
                    Dim params_req = CType(dr.OriginalRequestObject, HistQuoteDataBaseRequest)

                    Dim smb As KeyValuePair(Of Quote, Integer)
                    If SymbolSearches.Any(Function(u) Abstracts.CommonShared.StringEquals(u.Key.symbol, params_req.Quote.symbol)) Then
                        smb = SymbolSearches.Where(Function(u) Abstracts.CommonShared.StringEquals(u.Key.symbol, params_req.Quote.symbol)).FirstOrDefault
                    End If

                    If smb.Key Is Nothing = True Then
                        Master.Applications.Data.GetQuoteOrAdd(params_req.Quote.symbol)
                    Else
                        objr = String.Format("/v1/markets/candles/{0}?startTime={1}&endTime={2}&interval={3}", smb.Value, params_req.StartTime.ToString("s") + "-5:00", params_req.EndTime.ToString("s") + "-5:00", ToCandleInterval(params_req.Interval))
                    End If

                Case Else

            End Select
            If objr <> Nothing Then
                If is_post = True Then

                Else

                End If
            Else
                Return New Market.OrderProcessParameters

            End If

            Return res
        End Function

        ''' <summary>
        ''' Joins pairs as key=value with ampersands, in dictionary order and without encoding. For
        ''' example, quantity 5 and action BUY give quantity=5&amp;action=BUY, and an empty
        ''' dictionary gives Nothing.
        ''' </summary>
        Private Function ToQP(ByVal Q As Dictionary(Of String, String)) As String
            Dim res As String

            Dim tmp As String = Nothing
            Dim t1 As String = Nothing
            For Each it In Q
                tmp = it.Key & "=" & it.Value
                If t1 <> Nothing Then
                    t1 += "&"
                End If
                t1 += tmp
            Next
            res = t1

            Return res
        End Function

        ''' <summary>
        ''' Writes the parent order's filtered keys, then for each leg its side, quantity and
        ''' option_symbol, with the leg index inserted before every equals sign. The first leg's
        ''' quantity=5 becomes quantity[0]=5. The replace also affects any equals sign inside a
        ''' value.
        ''' </summary>
        Private Function ToXMLGatewayPOSTOrderData(ByVal Q As Abstracts.Order) As String
            Dim t1 As New System.Text.StringBuilder

            Dim dc = ToAPIBasic(Q)
            Dim dc2 = New Dictionary(Of String, String)
            Dim i2 As Integer = 0

            ' The price key is kept only for orders that are not market orders.
            dc = FilterKeys(dc, "class,symbol,duration,type" & If(Q.IsMarketPriceType = False, ",price", ""))
            t1.Append(ToQP(dc))

            For Each iO As Abstracts.Order In Q.Orders
                dc2 = FilterKeys(ToAPIBasic(iO), "side,quantity,option_symbol")
                t1.Append("&" & ToQP(dc2).Replace("=", String.Format("[{0}]=", i2)))
                i2 += 1
            Next
            Return t1.ToString
        End Function

        Private Function ToOrderQueryString(ByVal Q As Abstracts.Order) As String
            Return ToQP(ToAPIBasic(Q))
        End Function

        ''' <summary>
        ''' Builds the order's field set. symbolId is 0 when the symbol has no id yet, and limit and
        ''' stop prices appear only for their price types. Both route fields are AUTO because ToTDRT
        ''' ignores its argument.
        ''' </summary>
        Private Function ToAPIBasic(ByVal oe As Abstracts.Order) As Dictionary(Of String, String)
            Dim res As New Dictionary(Of String, String)
            res.Add("symbolId", ToSymbolSearchID(oe.Quote.symbol))
            res.Add("quantity", oe.orderedQuantity)
            If oe.IsLimitPriceType = True Then res.Add("limitPrice", oe.limitPrice)
            If oe.IsStopPriceType = True Then res.Add("stopPrice", oe.stopPrice)
            res.Add("isAllOrNone", oe.allOrNone.ToString.ToLower)
            res.Add("orderType", ConvertOrderType(oe.priceType))
            res.Add("timeInForce", ToTDTIF(oe.orderTerm))
            res.Add("action", ToTDON(oe.orderAction))
            res.Add("primaryRoute", ToTDRT(oe.routingDestination).ToUpper)
            res.Add("secondaryRoute", ToTDRT(oe.routingDestination).ToUpper)

            Return res
        End Function

        ''' <summary>
        ''' When not connected, reloads the mapping, defaults an empty host to the loopback address
        ''' and connects, putting connect errors and exceptions into the response. When already
        ''' connected, it reports that as an error and disconnects, so a second call turns the
        ''' connection off.
        ''' </summary>
        Public Overrides Function AuthenticateUsingCustomWorkflow() As garleDor.Response.BasicResponse
            Dim response = New Response.BasicResponse

            If ibClient Is Nothing Then ibClient = New IBClient


            If Not ibClient.Connection.IsConnected Then
                LoadSymbolConversionMap()
                If String.IsNullOrEmpty(ibClient.Connection.Host) Then
                    ibClient.Connection.Host = "127.0.0.1"
                End If

                Try
                    response.Errors.Add(ibClient.Connect().Errors)
                Catch ex As Exception
                    response.Errors.Add("Couldn't connect to TWS or IB Gateway!")
                    response.Errors.Add(ex.Message)
                End Try
            Else
                response.Errors.Add("Already Connected!")
                ibClient.Connection.IsConnected = False
                ibClient.clientSocket.eDisconnect()
            End If

            Return response
        End Function

        ''' <summary>
        ''' Only BOTH_CALLS_AND_PUTS needs a different name; other values pass through as their enum
        ''' names.
        ''' </summary>
        Private Function ToIBChainType(ByVal chainType As OptionChainBase.EnumchainType) As String
            Select Case chainType
                Case OptionChainBase.EnumchainType.BOTH_CALLS_AND_PUTS
                    Return "CALL_AND_PUT"
            End Select

            Return chainType.ToString
        End Function

        ''' <summary>
        ''' Waits on Result of the client's chart request, so the caller is held until that request
        ''' completes.
        ''' </summary>
        Public Overrides Function RequestChartData(fr As HistQuoteDataBaseRequest) As ProviderDataResponse(Of HistoricalDataPointChain)
            Return ibClient.RequestChartData(fr).Result
        End Function

        ''' <summary>
        ''' Built once and then cached. It is the base mapping plus separate maps for broker quotes,
        ''' option expiration dates and option chains. Each map is limited to MinRequestTime
        ''' milliseconds, has a 1 ms minimum and cannot be edited by the user.
        ''' </summary>
        Public Overrides Function GetSupportedServicesMapping() As List(Of ProviderServicesMap)
            If _SupportedServicesMapping Is Nothing Then

                _SupportedServicesMapping = MyBase.GetSupportedServicesMapping()

                Dim servicesMap As New ProviderServicesMap
                servicesMap.Services.Add(New ProviderServicesMapDetail(Provider.ProviderBase.EnumProviderServices.Quote_Broker_Based, 1))
                servicesMap.Services.Last.RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.MarketDataServices))
                servicesMap.RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.MarketDataServices))
                servicesMap.RateLimitMin = New TimeSpan(0, 0, 0, 0, 1)
                servicesMap.RateLimitIsEditable = False
                _SupportedServicesMapping.Add(servicesMap)

                servicesMap = New ProviderServicesMap
                servicesMap.Services.Add(New ProviderServicesMapDetail(Provider.ProviderBase.EnumProviderServices.OptionChainExpirationDateRequest, 1))
                servicesMap.Services.Last.RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.MarketDataServices))
                servicesMap.RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.MarketDataServices))
                servicesMap.RateLimitMin = New TimeSpan(0, 0, 0, 0, 1)
                servicesMap.RateLimitIsEditable = False
                _SupportedServicesMapping.Add(servicesMap)

                servicesMap = New ProviderServicesMap
                servicesMap.Services.Add(New ProviderServicesMapDetail(Provider.ProviderBase.EnumProviderServices.OptionChainRequest, 1))
                servicesMap.Services.Last.RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.MarketDataServices))
                servicesMap.RateLimit = New TimeSpan(0, 0, 0, 0, MinRequestTime(DataProviderBaseExtension.EnumServicesTypes.MarketDataServices))
                servicesMap.RateLimitMin = New TimeSpan(0, 0, 0, 0, 1)
                servicesMap.RateLimitIsEditable = False
                _SupportedServicesMapping.Add(servicesMap)

                ' Removes delayed-quote services from every map, base maps included. ToList copies
                ' the matches first, so Remove does not change the list being enumerated.
                For Each es In _SupportedServicesMapping
                    es.Services.Where(Function(s) s.Service = Provider.ProviderBase.EnumProviderServices.Quote_Delayed).ToList.ForEach(Sub(s) es.Services.Remove(s))
                Next
            End If
            Return _SupportedServicesMapping
        End Function

        ''' <summary>
        ''' The key is converted to EnumCustomService numerically, so "1" means SymbolUpdate, and a non-numeric key
        ''' throws InvalidCastException. The work runs synchronously on the caller's thread, and
        ''' success is reported regardless of its outcome.
        ''' </summary>
        Public Overrides Function RequestCustomService(ByVal CustomServiceKey As String) As ProviderDataResponse(Of Boolean)
            Select Case CType(CustomServiceKey, EnumCustomService)
                Case EnumCustomService.SymbolUpdate
                    Dim dr As New DataRouter(DataContainers.DataPoolManager.EnumServicesSubTypes.Custom_Request_Route)
                    dr.CustomServicePathID = CInt(CType(CustomServiceKey, EnumCustomService))
                    Services_DoWork_Thread(Nothing, New System.ComponentModel.DoWorkEventArgs(dr))
            End Select
            Return New ProviderDataResponse(Of Boolean)(True, ProviderDataResponseStatus.EnumResponseStatus.Request_Success)
        End Function


        ''' <summary>
        ''' Keeps only entries whose key exactly matches, including case, one of the comma-separated
        ''' names. Names that are not present in values are simply ignored.
        ''' </summary>
        Private Function FilterKeys(ByVal values As Dictionary(Of String, String), ByVal keys As String) As Dictionary(Of String, String)     'filters only options asked for
            Dim res As New Dictionary(Of String, String)

            For Each i2 In values
                If keys.Split(",").Contains(i2.Key) = True Then res.Add(i2.Key, i2.Value)
            Next

            Return res
        End Function

        ''' <summary>
        ''' Created on first read and then reused.
        ''' </summary>
        Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
            Get
                If _AddinClassInfo Is Nothing = True Then
                    _AddinClassInfo = New Addin.AddinClassInfo
                    With _AddinClassInfo
                        .Title = "Interactive Brokers"
                        .UniqueGUID = "9"

                    End With
                End If
                Return _AddinClassInfo
            End Get
        End Property

        ''' <summary>
        ''' A new object is built on each read, marked with the Custom method; the connection itself
        ''' is made by AuthenticateUsingCustomWorkflow.
        ''' </summary>
        Public Overrides ReadOnly Property Authentication As Provider.Security.AuthenticationInfo
            Get
                Dim iEX As New Provider.Security.Authentication_OAuthV2
                iEX.AuthenticationMethod = Provider.Security.AuthenticationInfo.EnumAuthenticationMethod.Custom

                Return iEX
            End Get
        End Property


        ''' <summary>
        ''' Sets broker capabilities, fees, a 4-minute refresh interval and the index tickers, then
        ''' loads the mapping and creates the client. QuoteNASD is set here, and ToBrokerSymbology
        ''' relies on it for composite indexes.
        ''' </summary>
        Public Sub New()
            MyBase.New() 'Constructor
            RequiresSecureOAuthAccessTokenURL = False 'Dont change
            SupportsOptionsAdvancedOrders = False 'Will use realtive routing instead on quote relativepricing
            SupportsEquityOptions = False 'Will not use openly advanced options strategies
            IsTestMode = False 'Test Mode Only  Remember this in production or you will embarrass yourself publically and send your money to other people. 

            ' Follows IsTestMode, which is false here, so the token process is not bypassed.
            ByPassGetTokenProcess = IsTestMode 'take default token dont peform getToken http calls   
            KeyName = "InteractiveBrokers"
            SkipsFirstAuthorizationProcess = False


            RequiresRefreshInterval = True
            RefreshInterval = New TimeSpan(0, 4, 0)


            SupportsDowSPNasdaqQuoteRequest = True 'get indexes directly or convert to ETFs?
            SupportsOrderRouting = False

            ' Fee structures per asset class: 3.49 for ETF and stock trades and 0.35 for option
            ' contracts, the second with its last flag set.
            Fees.Add(garleDor.Provider.Broker.EnumCommssionBasedAssetClass.ETF_STOCK, New garleDor.Provider.BrokerCommissionStructure(3.49D, 3.49D, 0, 0, False)) 'Transaction Cost section
            Fees.Add(garleDor.Provider.Broker.EnumCommssionBasedAssetClass.option_contracts, New garleDor.Provider.BrokerCommissionStructure(0.35D, 0.35D, 0, 0, True)) 'Transaction Cost section



            QuoteDJI = "INDU" 'DJI Ticker
            QuoteNASD = "COMP" 'NASD Ticker
            QuoteSPX = "SPX" 'S&P 500 Ticker


            LoadSymbolConversionMap()

            ' The client is normally still unset during construction. Broker is assigned
            ' unconditionally so the client holds a reference to this provider.
            If ibClient Is Nothing = True Then
                ibClient = New IBClient
            End If
            ibClient.Broker = Me


        End Sub

        ''' <summary>
        ''' Names used by the candle route. Intervals not listed, including the seconds, weekly and
        ''' monthly ones, fall back to OneMinute.
        ''' </summary>
        Private Function ToCandleInterval(ByVal interval As HistQuoteDataBaseRequest.EnumBarInterval) As String
            Select Case interval
                Case HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_1
                    Return "OneMinute"
                Case HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_3
                    Return "ThreeMinutes"
                Case HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_5
                    Return "FiveMinutes"
                Case HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_15
                    Return "FifteenMinutes"
                Case HistQuoteDataBaseRequest.EnumBarInterval.MiniTick_30
                    Return "HalfHour"
                Case HistQuoteDataBaseRequest.EnumBarInterval.Hourly_60
                    Return "OneHour"
                Case HistQuoteDataBaseRequest.EnumBarInterval.Daily_1
                    Return "OneDay"
            End Select
            Return "OneMinute"
        End Function

        ''' <summary>
        ''' Reads a late-bound JSON object and uses only the first chain whose expiryDate equals the
        ''' expiration. A strike repeated across roots keeps only its first entry because the
        ''' strikes list blocks duplicates. If no chain matches, the result is an empty list.
        ''' </summary>
        Private Function ToOptionChain(ByVal json As Object, ByVal expiration As Date, ByVal symbol As String) As List(Of OptionChain)
            Dim res As New List(Of OptionChain)
            Dim oc As New InteractiveBrokersOptionChain
            Dim strikes As New List(Of Decimal)

            For Each chain In json("optionChain")
                If CDate(chain("expiryDate")) = expiration Then
                    For Each root In chain("chainPerRoot")
                        For Each strike In root("chainPerStrikePrice")
                            oc = New InteractiveBrokersOptionChain
                            oc.strikePrice = CDec(strike("strikePrice"))
                            If strikes.Contains(oc.strikePrice) = False Then
                                With oc
                                    .SetExpiration(expiration)
                                    .symbol = symbol
                                    .OptionType = OptionChainBase.EnumchainType.BOTH_CALLS_AND_PUTS
                                    .callSymbolId = CInt(strike("callSymbolId"))
                                    .putSymbolId = CInt(strike("putSymbolId"))
                                End With
                                strikes.Add(oc.strikePrice)
                                res.Add(oc)
                            End If
                        Next
                    Next
                    Exit For
                End If
            Next

            Return res
        End Function

        ''' <summary>
        ''' Unknown price types, including market, become MKT. ToOrderPriceType is the inverse and
        ''' reads unknown text back as Market.
        ''' </summary>
        Friend Shared Function ConvertOrderType(ByVal e As OrderBase.EnumPriceType) As String
            Select Case e
                Case OrderBase.EnumPriceType.Limit
                    Return "LMT"
                Case OrderBase.EnumPriceType.Stop
                    Return "STP"
                Case OrderBase.EnumPriceType.Stop_Limit
                    Return "STP LMT"
                Case Else
                    Return "MKT"
            End Select
        End Function

        ''' <summary>
        ''' Actions outside both groups, such as none, return Nothing.
        ''' </summary>
        Private Shared Function ToTDON(ByVal e As OrderBase.enumOrderAction) As String
            Select Case e
                Case OrderBase.enumOrderAction.buy_open, OrderBase.enumOrderAction.buy_to_cover, OrderBase.enumOrderAction.buy, OrderBase.enumOrderAction.buy_close
                    Return "BUY"
                Case OrderBase.enumOrderAction.sell_short, OrderBase.enumOrderAction.sell_close, OrderBase.enumOrderAction.sell_open, OrderBase.enumOrderAction.sell
                    Return "SELL"
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' The match is case-sensitive. BUY maps to buy_open and SELL to sell_close, so ToTDON of
        ''' the result gives the same text back, while lowercase input becomes none.
        ''' </summary>
        Public Shared Function ConvertToOrderAction(ByVal n As String) As OrderBase.enumOrderAction
            Select Case n
                Case "BUY"
                    Return OrderBase.enumOrderAction.buy_open
                Case "SELL"
                    Return OrderBase.enumOrderAction.sell_close
                Case Else
                    Return OrderBase.enumOrderAction.none

            End Select
        End Function
        Private Function ToOrderPriceType(ByVal f As String) As OrderBase.EnumPriceType
            Select Case f
                Case "LMT"
                    Return OrderBase.EnumPriceType.Limit
                Case "MKT"
                    Return OrderBase.EnumPriceType.Market
                Case "STP"
                    Return OrderBase.EnumPriceType.Stop
                Case "STP LMT"
                    Return OrderBase.EnumPriceType.Stop_Limit
                Case Else
                    Return OrderBase.EnumPriceType.Market
            End Select
        End Function
        ''' <summary>
        ''' Ignores its input and always reports Auto, matching ToTDRT.
        ''' </summary>
        Private Function ToRoutingDestination(ByVal f As String) As OrderBase.EnumRoutingDestination
            Return OrderBase.EnumRoutingDestination.Auto
        End Function
        Private Function ToTDRT(ByVal e As OrderBase.EnumRoutingDestination) As String
            Return "Auto"
        End Function

        ''' <summary>
        ''' Unlisted terms become GoodTillCanceled. ToTDTimeInfForce reverses these names, so Day
        ''' round-trips to Day_Order.
        ''' </summary>
        Private Function ToTDTIF(ByVal e As OrderBase.EnumOrderTerm) As String
            Select Case e
                Case OrderBase.EnumOrderTerm.Good_till_Extended_Day
                    Return "GoodTillExtendedDay"
                Case OrderBase.EnumOrderTerm.Day_Order
                    Return "Day"
                Case OrderBase.EnumOrderTerm.Fill_or_Kill
                    Return "FillOrKill"
                Case OrderBase.EnumOrderTerm.Immediate_or_Cancel
                    Return "ImmediateOrCancel"
                Case Else
                    Return "GoodTillCanceled"
            End Select

        End Function

        Private Function ToTDTimeInfForce(ByVal f As String) As OrderBase.EnumOrderTerm
            Select Case f
                Case "GoodTillExtendedDay"
                    Return OrderBase.EnumOrderTerm.Good_till_Extended_Day
                Case "Day"
                    Return OrderBase.EnumOrderTerm.Day_Order
                Case "FillOrKill"
                    Return OrderBase.EnumOrderTerm.Fill_or_Kill
                Case "ImmediateOrCancel"
                    Return OrderBase.EnumOrderTerm.Immediate_or_Cancel
                Case "GoodTillCanceled"
                    Return OrderBase.EnumOrderTerm.Good_till_Cancel
                Case Else
                    Return OrderBase.EnumOrderTerm.Good_till_Cancel
            End Select

        End Function

        ''' <summary>
        ''' A missing symbol makes FirstOrDefault return a default pair whose Value is 0, so a
        ''' result of 0 means the symbol is unknown.
        ''' </summary>
        Private Function ToSymbolSearchID(ByVal p As String) As Integer
            Try
                Return SymbolSearches.Where(Function(q) Abstracts.CommonShared.StringEquals(q.Key.symbol, p)).FirstOrDefault.Value
            Catch ex As Exception
                Return 0
            End Try
        End Function
        ''' <summary>
        ''' A missing id gives a default pair with a Nothing key. Reading its symbol throws, and the
        ''' catch turns that into Nothing.
        ''' </summary>
        Private Function ToSymbolSearch(ByVal p As Integer) As String
            Try
                Return SymbolSearches.FirstOrDefault(Function(q) q.Value = p).Key.symbol
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' A missing id returns the default pair's Nothing key directly.
        ''' </summary>
        Private Function ToSymbolSearchQuote(ByVal p As Integer) As Quote
            Try
                Return SymbolSearches.FirstOrDefault(Function(q) q.Value = p).Key
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Binds the form to ibClient.Connection itself, so edits made in the form change the host
        ''' and other settings that AuthenticateUsingCustomWorkflow connects with.
        ''' </summary>
        Public Function GetPreLogonUI() As Windows.Controls.Control Implements IBrokerHaveSpecialPreLogonInfoToGather.GetPreLogonUI
            If ibClient Is Nothing Then ibClient = New IBClient
            Dim auc As New IBPreLogonForm

            auc.Form.ShowImportExportControl = Windows.Visibility.Hidden
            auc.Form.LoadAnyPublicProperty = True
            auc.Form.DataFormItem = ibClient.Connection
            auc.Form.LoadDefaultSettings()

            Return auc

        End Function

        ''' <summary>
        ''' Delegates to the connection's own validity check; the client exists from construction
        ''' onward.
        ''' </summary>
        Public Function CanProceed() As Boolean Implements IBrokerHaveSpecialPreLogonInfoToGather.CanProceed
            Return ibClient.Connection.IsValid
        End Function

        ''' <summary>
        ''' The control must be the IBPreLogonForm returned by GetPreLogonUI; any other control
        ''' makes the cast throw.
        ''' </summary>
        Public Sub ControlAdded(b As Windows.Controls.Control) Implements IBrokerHaveSpecialPreLogonInfoToGather.ControlAdded
            Dim uc = CType(b, IBPreLogonForm)
            uc.Form.ShowLoadDefaultButton = False
        End Sub

        ''' <summary>
        ''' Handles each object the client publishes and queues it under its runtime type's full
        ''' name. If another thread added the key first, TryAdd fails quietly and the indexer then
        ''' finds that thread's queue.
        ''' </summary>
        Private Sub ToDataType(ByVal n As garleDor.Abstracts.SuperBaseAbstract) Handles ibClient.OnDataReceived
            If n Is Nothing = False Then
                Dim n1 As String = n.GetType.FullName
                If RealTimeDataQueue.Keys.Contains(n1) = False Then RealTimeDataQueue.TryAdd(n1, New System.Collections.Concurrent.ConcurrentQueue(Of Abstracts.SuperBaseAbstract))
                RealTimeDataQueue(n1).Enqueue(n)
            End If

        End Sub
#Region "Account"
        ''' <summary>
        ''' Returns any pending balances from the queue. When none are waiting, it asks for the full
        ''' account summary with every tag name in EnumAccountSummaryTags and reports
        ''' Request_Failed; the answers arrive through ToDataType for a later call.
        ''' </summary>
        Public Overrides Function RequestAccountBalance(ByVal e As String) As ProviderDataResponse(Of IEnumerable(Of AccountBalance))
            Dim response = GetDataFromRealTimeQueueStorage(Of Generics.StreamingObject(Of AccountBalance))().Cast(Of Generics.StreamingObject(Of AccountBalance))()
            Dim balance = response.Select(Function(x) x.Source).ToList()

            If Not balance.Any() Then
                ibClient.clientSocket.reqAccountSummary(GetNextID(), "All", String.Join(",",
                    [Enum].GetNames(GetType(IBClient.EnumAccountSummaryTags)).ToArray()))
            End If

            Return New ProviderDataResponse(Of IEnumerable(Of AccountBalance))(balance, If(balance.Any(),
                ProviderDataResponseStatus.EnumResponseStatus.Request_Success, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed))
        End Function

        ''' <summary>
        ''' Asks the client only when it flags changes; otherwise it returns Request_LocalData with
        ''' Nothing as the list.
        ''' </summary>
        Public Overrides Function RequestOrderList(ByVal e As String) As ProviderDataResponse(Of IEnumerable(Of OrderList))
            If ibClient.HasOrderListChanges Then
                Return ibClient.RequestOrderList(e)
            Else
                Return New ProviderDataResponse(Of IEnumerable(Of OrderList))(Nothing, ProviderDataResponseStatus.EnumResponseStatus.Request_LocalData)
            End If
        End Function

        Public Overrides Function GetNextOrderID() As String
            Return ibClient.GetNextOrderID()
        End Function

        ''' <summary>
        ''' Failure is decided only by whether the returned order carries errors.
        ''' </summary>
        Public Overrides Function RequestOrderCancel(ByVal e As OrderList) As ProviderDataResponse(Of OrderList)
            Dim res As OrderList = ibClient.PlaceOrderCancel(e)
            Return New ProviderDataResponse(Of OrderList)(res, If(res.Errors.Any(), ProviderDataResponseStatus.EnumResponseStatus.Request_Failed, ProviderDataResponseStatus.EnumResponseStatus.Request_Success))
        End Function

        ''' <summary>
        ''' Also passes the first error's Problem as the message, or an empty message when there are
        ''' no errors.
        ''' </summary>
        Public Overrides Function RequestOrderPlacement(ByVal e As Abstracts.Order) As ProviderDataResponse(Of OrderList)
            Dim res As OrderList = ibClient.PlaceOrder(e)
            Return New ProviderDataResponse(Of OrderList)(res, If(res.Errors.Any(), ProviderDataResponseStatus.EnumResponseStatus.Request_Failed, ProviderDataResponseStatus.EnumResponseStatus.Request_Success), If(res.Errors.Any(), res.Errors.First.Problem, ""))
        End Function

        ''' <summary>
        ''' Reads positions only when the client has flagged updates, flattening every stream entry,
        ''' and then clears the flag. The next call returns Request_LocalData until new updates
        ''' arrive, and updates that flatten to nothing give Request_Failed.
        ''' </summary>
        Public Overrides Function RequestAccountPositions(ByVal e As String) As ProviderDataResponse(Of IEnumerable(Of AccountPosition))
            Dim positions As New List(Of AccountPosition)

            If ibClient.HasPostionUpdates Then
                positions = ibClient._AccountPositionStream.SelectMany(Function(a) a.Value.Select(Function(y) y.Source)).ToList()
                ibClient.HasPostionUpdates = False
            Else
                Return New ProviderDataResponse(Of IEnumerable(Of AccountPosition))(New List(Of AccountPosition),
                ProviderDataResponseStatus.EnumResponseStatus.Request_LocalData)
            End If


            Return New ProviderDataResponse(Of IEnumerable(Of AccountPosition))(positions, If(positions.Any(),
                ProviderDataResponseStatus.EnumResponseStatus.Request_Success, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed))

        End Function

        ''' <summary>
        ''' Publishes the current book state into the queue, drains the queue, and then subscribes
        ''' books that are not yet subscribed under fresh ids. New subscriptions show up in the data
        ''' of later calls.
        ''' </summary>
        Public Overrides Function RequestStreamingLimitOrderBook(l As IEnumerable(Of LimitOrderBook)) As ProviderDataResponse(Of IEnumerable(Of Generics.StreamingObject(Of LimitOrderBook)))
            Dim id As Integer

            ibClient.UpdatePublishCurrentLOBState()

            Dim data = (From v As Generics.StreamingObject(Of LimitOrderBook) In GetDataFromRealTimeQueueStorage(Of Generics.StreamingObject(Of LimitOrderBook))()).ToList()
            id = GetNextID()


            l.ToList().ForEach(Sub(s)
                                   If ibClient.IsSubscribed(s) = False Then
                                       id = GetNextID()
                                       Dim contract = ToContract(s.Quote)
                                       ibClient.StarLOBDataRecord(id, contract, s.Depth)
                                   End If
                               End Sub)

            Return New ProviderDataResponse(Of IEnumerable(Of Generics.StreamingObject(Of LimitOrderBook)))(data, If(data.Any(),
                ProviderDataResponseStatus.EnumResponseStatus.Request_Success, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed))
        End Function

#End Region

#Region "Market Quotes"
        ''' <summary>
        ''' Follows the same cycle as the book request: publish the current ticker state, drain
        ''' queued quotes, and start a request for each quote the client does not report as
        ''' subscribed. An id is taken for every quote, whether or not it is already subscribed.
        ''' </summary>
        Public Overrides Function RequestStreamingEquityQuotes(l As IEnumerable(Of Quote)) As ProviderDataResponse(Of IEnumerable(Of Generics.StreamingObject(Of Quote)))
            ibClient.UpdatePublishCurrentTickerState()

            Dim randomid As Integer
            Dim data = GetDataFromRealTimeQueueStorage(Of Generics.StreamingObject(Of Quote))().Cast(Of Generics.StreamingObject(Of Quote))().ToList()
            l.ToList().ForEach(Sub(s)
                                   randomid = GetNextID(s)
                                   If (Not ibClient.IsSubscribed(s, randomid)) Then
                                       Dim contract = ToContract(s)
                                       ibClient.StartickerDataRecord(randomid, contract)
                                       ' The False argument asks for streaming data rather than a
                                       ' snapshot; RequestEquityQuotes passes True here.
                                       ibClient.clientSocket.reqMktData(randomid, contract, "", False, New List(Of TagValue))
                                   End If
                               End Sub)

            Return New ProviderDataResponse(Of IEnumerable(Of Generics.StreamingObject(Of Quote)))(data, If(data.Any(),
                ProviderDataResponseStatus.EnumResponseStatus.Request_Success, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed))
        End Function

        ''' <summary>
        ''' Ids start at 1 and increase by one per call. Market data, book and account summary
        ''' requests all share this counter.
        ''' </summary>
        Private Function GetNextID() As Integer
            _BaseID += 1
            Return _BaseID
        End Function
        ''' <summary>
        ''' The quote is ignored; the id comes from the same counter.
        ''' </summary>
        Private Function GetNextID(s As Quote) As Integer
            Return GetNextID()
        End Function
        Private _BaseID As Integer

        ''' <summary>
        ''' Snapshot requests for every quote are sent only while the queue is empty, so calls keep
        ''' re-requesting until a quote has been queued. Pending quotes are returned as they are.
        ''' </summary>
        Public Overrides Function RequestEquityQuotes(l As IEnumerable(Of Quote)) As ProviderDataResponse(Of IEnumerable(Of Quote))
            Dim randomid As Integer

            Dim data = GetDataFromRealTimeQueueStorage(Of Quote)().Cast(Of Quote)()
            If Not data.Any() Then
                l.ToList().ForEach(Sub(s)
                                       randomid = GetNextID(s)
                                       Dim contract = ToContract(s)
                                       ibClient.StartickerDataRecord(randomid, contract)
                                       ibClient.clientSocket.reqMktData(randomid, contract, "", True, New List(Of TagValue))
                                   End Sub)
            End If

            Return New ProviderDataResponse(Of IEnumerable(Of Quote))(data, If(data.Any(),
                ProviderDataResponseStatus.EnumResponseStatus.Request_Success, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed))
        End Function


        ''' <summary>
        '''  Returns the quote that maps to a contract.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <returns></returns>
        Function ToQuote(e As IBApi.Contract) As Abstracts.Quote
            Dim q As Quote
            ' A mapping matches when its helper pattern, turned into a local symbol, equals the
            ' contract's LocalSymbol. The last match supplies the alias name, tick size and
            ' multiplier, and for FUT, IND and CASH contracts also the quote type.
            If (_SymbolMappings IsNot Nothing AndAlso _SymbolMappings.Any()) Then
                Dim v = _SymbolMappings.LastOrDefault(Function(m) Test(e, m))
                If v IsNot Nothing Then
                    q = New Quote(v.AliasSymbolName)
                    q.MinTick = v.MinTick
                    q.Multiplier = v.Multiplier
                    Select Case (e.SecType)
                        Case "FUT"
                            q.type = Quote.Enumtype.Future
                        Case "IND"
                            q.type = Quote.Enumtype.Index
                        Case "CASH"
                            q.type = Quote.Enumtype.Forex
                    End Select
                Else
                    ' Without a match, the quote takes Symbol, or LocalSymbol when Symbol is
                    ' empty.
                    q = New Quote(If(String.IsNullOrEmpty((e.Symbol)), e.LocalSymbol, e.Symbol))
                End If
            Else
                q = New Quote(If(String.IsNullOrEmpty((e.Symbol)), e.LocalSymbol, e.Symbol))
            End If

            Try
                ' A non-empty contract multiplier replaces the mapped one. A failed conversion is
                ' ignored, and the earlier value stays.
                If e.Multiplier <> Nothing Then q.Multiplier = e.Multiplier
            Catch ex As Exception

            End Try


            Return q
        End Function

        ''' <summary>
        ''' Mappings without a helper pattern never match, and any failure while building the local
        ''' symbol counts as no match.
        ''' </summary>
        Private Function Test(c As IBApi.Contract, m As SymbolMapping) As Boolean
            If c Is Nothing Or m Is Nothing OrElse
                       String.IsNullOrEmpty(m.AutoSymbolHelper) = True Then
                Return False
            Else
                Try
                    Dim l As String = LocalizeLocalSymbol(m.AutoSymbolHelper)
                    Return Abstracts.CommonShared.StringEquals(l, c.LocalSymbol)
                Catch ex As Exception
                    Return False
                End Try
            End If

        End Function

        ''' <summary>
        ''' Turns a helper pattern of the form root,FUT,year,month,day,yearOffset,monthOffset into a
        ''' future local symbol. The result is the root, then a letter chosen by where the adjusted
        ''' month and day fall against the quarterly boundaries, then the last digit of the adjusted
        ''' year. An empty or asterisk year, month or day takes today's value, and any parse or date
        ''' error returns Nothing.
        ''' </summary>
        Private Function LocalizeLocalSymbol(ByVal p As String) As String
            Try
                Dim ar = p.Split(",")

                Dim t = CType([Enum].Parse(GetType(enumSecType), ar(1)), enumSecType)
                Select Case t
                    Case enumSecType.FUT


                        Dim mYear As Integer = If(ar.Length >= 3 AndAlso Not String.IsNullOrEmpty(ar(2)) AndAlso ar(2).Trim <> "*", CInt(ar(2)), Now.Year)
                        Dim mMonth As Integer = If(ar.Length >= 4 AndAlso Not String.IsNullOrEmpty(ar(3)) AndAlso ar(3).Trim <> "*", CInt(ar(3)), Now.Month)
                        Dim mDay As Integer = If(ar.Length >= 5 AndAlso Not String.IsNullOrEmpty(ar(4)) AndAlso ar(4).Trim <> "*", CInt(ar(4)), Now.Day)
                        Dim mYearOffset As Integer = If(ar.Length >= 6 AndAlso Not String.IsNullOrEmpty(ar(5)), CInt(ar(5)), 0)
                        ' Offsets are added to the date built from the year and month, so a month
                        ' offset may cross a year end. For example, month 11 with offset 2 gives
                        ' January of the next year. The date is built on day 1 first, and the
                        ' requested day is applied after clamping.
                        Dim mMonthOffset As Integer = If(ar.Length >= 7 AndAlso Not String.IsNullOrEmpty(ar(6)), CInt(ar(6)), 0)

                        'add offset and remodel
                        Dim mDState As Date = New Date(mYear, mMonth, 1, Now.Hour, Now.Minute, Now.Second).AddYears(mYearOffset).AddMonths(mMonthOffset)
                        'maxdays in month
                        Dim mMaxDaysInMonth As Integer = Date.DaysInMonth(mDState.Year, mDState.Month)
                        'limit days
                        If mMaxDaysInMonth < mDay Then
                            mDay = mMaxDaysInMonth
                        End If
                        'assign day
                        mDState = New Date(mDState.Year, mDState.Month, mDay, mDState.Hour, mDState.Minute, mDState.Second)

                        ' The boundaries are the dates GetXWeekDayInMonth returns for Friday index
                        ' 3 of March, June, September and December of the current year.
                        Dim md1 As Date = MarketMath.GetXWeekDayInMonth(New Date(Now.Year, 3, 1), DayOfWeek.Friday, 3)
                        Dim md2 As Date = MarketMath.GetXWeekDayInMonth(New Date(Now.Year, 6, 1), DayOfWeek.Friday, 3)
                        Dim md3 As Date = MarketMath.GetXWeekDayInMonth(New Date(Now.Year, 9, 1), DayOfWeek.Friday, 3)
                        Dim md4 As Date = MarketMath.GetXWeekDayInMonth(New Date(Now.Year, 12, 1), DayOfWeek.Friday, 3)

                        ' The letter is chosen using the current year, so only the adjusted month
                        ' and day decide it, while the digit below uses the adjusted year. A day
                        ' that does not exist in the current year throws, and the pattern then
                        ' yields Nothing.
                        Dim CurrentDate As New Date(Date.Now.Year, mDState.Month, mDState.Day, mDState.Hour, mDState.Minute, mDState.Second)
                        Dim k2 As String = Nothing

                        ' For example, month 1 and day 15 fall before the March boundary and get
                        ' H, while a date on or after the September boundary gets Z. If no branch
                        ' matches, k2 stays Nothing and no letter is added.
                        If CurrentDate < md1 Then
                            k2 = "H"
                        ElseIf MarketMath.IsMonthBetweenMonths(CurrentDate, md1, md2) Then
                            k2 = "M"
                        ElseIf MarketMath.IsMonthBetweenMonths(CurrentDate, md2, md3) Then
                            k2 = "U"
                        ElseIf CurrentDate >= md3 Then
                            k2 = "Z"
                        End If

                        ' Substring(3) keeps only the last digit of a four-digit year.
                        Return ar(0) & k2 & mDState.Year.ToString.Substring(3)
                    Case Else
                End Select

            Catch ex As Exception

            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the contract that maps to this quote. if a symbolmap can be found for the contract
        ''' </summary>
        ''' <param name="e"></param>
        ''' <returns></returns>
        Function ToContract(e As String) As IBApi.Contract
            Return ToContract(New Quote(e))
        End Function

        ''' <summary>
        ''' Returns the contract that maps to this quote. if a symbolmap can be found for the contract
        ''' </summary>
        ''' <param name="e"></param>
        ''' <returns></returns>
        Function ToContract(e As Quote) As IBApi.Contract
            Dim c As New IBApi.Contract()
            ' Sets defaults: symbol and currency come from the quote and the exchange ends up as
            ' SMART. Equities, ETFs and funds become STK, options become OPT, indexes become IND,
            ' and other types use their own enum name.
            With c
                .Symbol = e.symbol
                .Currency = e.Currency.ToString()
                .Exchange = "Primary Exchange"
                .Exchange = "SMART" ' CORRECT
                Select Case e.type
                    Case Quote.Enumtype.Equity
                        .SecType = Quote.Enumtype.STK.ToString()
                    Case Quote.Enumtype.Option
                        .SecType = Quote.Enumtype.OPT.ToString()
                    Case Quote.Enumtype.Index
                        .SecType = Quote.Enumtype.IND.ToString()
                    Case Quote.Enumtype.ETF, Quote.Enumtype.Fund
                        .SecType = Quote.Enumtype.STK.ToString()
                    Case Else
                        .SecType = e.type.ToString()
                End Select
            End With

            ' The last mapping whose alias equals the symbol is applied after the defaults, and
            ' its stored contract is copied onto c through a shallow save and load. A helper
            ' pattern, when present, then sets LocalSymbol last, so it replaces any stored value.
            If (_SymbolMappings IsNot Nothing AndAlso _SymbolMappings.Any()) Then
                Dim v = _SymbolMappings.LastOrDefault(Function(m) Abstracts.CommonShared.StringEquals(m.AliasSymbolName, e.symbol))
                If v IsNot Nothing Then


                    Dim r_q = New SuperBaseAbstract
                    r_q.Load(r_q.SaveShallow(v.DataObject), c)
                    If String.IsNullOrEmpty(v.AutoSymbolHelper) = False Then c.LocalSymbol = LocalizeLocalSymbol(v.AutoSymbolHelper)
                End If
            End If

            Return c
        End Function
#End Region

        ''' <summary>
        ''' Gets an account linked
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function RequestAccountList() As ProviderDataResponse(Of IEnumerable(Of Account))
            ' Follows the same cycle as balances: it returns queued accounts, or asks for managed
            ' accounts and reports Request_Failed until they arrive.
            Dim l As IEnumerable(Of Account) = GetDataFromRealTimeQueueStorage(Of Account)().Cast(Of Account)()
            If Not l.Any Then
                ibClient.clientSocket.reqManagedAccts()
            End If
            Return New ProviderDataResponse(Of IEnumerable(Of Account))(l, If(l.Any, ProviderDataResponseStatus.EnumResponseStatus.Request_Success, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed))
        End Function

        ''' <summary>
        ''' Copies the queue for type T, creating it if absent, then dequeues as many items as were
        ''' copied. Because dequeue is first-in first-out, with a single reader these are exactly
        ''' the copied items, and anything enqueued in the meantime stays for the next call.
        ''' </summary>
        Private Function GetDataFromRealTimeQueueStorage(Of T)() As List(Of SuperBaseAbstract)
            Dim key As String = GetType(T).FullName

            Dim l As New List(Of SuperBaseAbstract)
            If RealTimeDataQueue.Keys.Contains(key) = False Then RealTimeDataQueue.TryAdd(key, New System.Collections.Concurrent.ConcurrentQueue(Of Abstracts.SuperBaseAbstract))

            If RealTimeDataQueue(key).Any = True Then
                l = RealTimeDataQueue(key).ToList
                If l.Any = True Then
                    l.ForEach(Sub(o)
                                  RealTimeDataQueue(key).TryDequeue(o)
                              End Sub)
                End If
            End If
            Return l
        End Function

        ''' <summary>
        ''' Returns a fixed HTML disclaimer, built anew on each call.
        ''' </summary>
        Public Overrides Function GetPreTradeDisclosureInfo() As PreTradeDisclosureInfo
            Dim res As New PreTradeDisclosureInfo
            res.HTML = "<p align='center'><b><font face='Arial' color='#FF0000' size='5'>garleDor &amp; Interactive Brokers <br>Integration Disclaimer.</font></b></p><p align='center'><font face='Arial'>The current version of this integration is in BETA non production form. Although most functionality works ( ordering, canceling , account positions ) please note that all functionalities may or may not work as expected. <br>Please contact<a target='_blank' href='http://www.garledor.example/'> <b>garleDor support</b></a> for details on various special IB contract setups and other IB related settings.</font></p>"
            Return res
        End Function

    End Class
End Namespace
