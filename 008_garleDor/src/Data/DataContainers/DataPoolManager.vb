' Keeps the application's in-memory data pools and merges provider replies into them. There is one
' DataPool per service subtype, plus per-account pools created on first use.
' ProcessDataFromProvider and the Update overloads route incoming data by service path or payload
' type. Each update finds the matching pooled item, copies values into it or adds it, purges items
' marked for removal, and then calls NotifyEndUpdate on the pool it touched. Quotes and limit
' order books are kept as one pooled instance per instrument through GetQuoteOrAdd and its
' siblings, and orders, positions and chart chains are bound to those instances, while the
' AddToRequest overloads queue outgoing requests in the matching request pool and stamp the time
' of the last request.
Imports garleDor.DataProvider.DataProviderBaseExtension
Imports System.Collections.ObjectModel
Imports garleDor.Generics
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Core
Namespace Data.DataContainers


''' <summary>
''' Marked Serializable, so every instance field, including Master and the pool dictionaries, is
''' part of the serialized state.
''' </summary>
<Serializable()>
Public NotInheritable Class DataPoolManager
    ''' <summary>
    ''' The owning application, set once by the constructor. It supplies logging, order, robot and
    ''' data services, and the primary provider's index symbols.
    ''' </summary>
    Dim Master As MasterApplication

    ''' <summary>
    ''' Initialize runs inside the constructor, so every fixed pool exists before any caller can
    ''' reach Pools or a PoolOf property.
    ''' </summary>
    Public Sub New(ByVal m As MasterApplication)
        Me.Master = m

        Initialize()
    End Sub

    ''' <summary>
    ''' Empties both the lookup request pool and the lookup result pool together, so no results
    ''' outlive their requests. NotifyEndUpdate is not called here.
    ''' </summary>
    Public Sub CleanUpProductLookUpData()
        Me.Pools(EnumServicesSubTypes.ProductLookupRequest).Items.Clear()
        Me.Pools(EnumServicesSubTypes.ProductLookup).Items.Clear()
    End Sub

    ''' <summary>
    ''' Values are grouped by hundreds: 1xx alerts, 2xx market data, 3xx orders, 4xx accounts and
    ''' charts, 9xx internal processing, and 1000 and up routing. IsSubService and
    ''' ServiceMakesDataRequest depend on these numbers. ConvertRequestTypeToDataType depends on
    ''' each request member being named as its data member plus "Request". Renumbering or renaming
    ''' members changes their results.
    ''' </summary>
    Public Enum EnumServicesSubTypes
        Alerts = 100
        InstructionsRequest = 101
        Quote = 200
        Quote_Pending_Approval = 201
        ProductLookup = 202
        ProductLookupRequest = 203
        OptionChain = 204
        OptionChainRequest = 205
        OptionExpiredates = 206
        OptionExpiredatesRequest = 207
        Equity_Top_List = 208
        Equity_Top_List_Request = 209
        NewsRequest = 210
        NewsStoryRequest = 211
        GetSymbolLookupRequest = 212
        OrderList = 300
        OrderListRequest = 301
        Order_Que = 302
        Order_Que_Cancel = 303
        Prepared_Orders = 304
        Order_Que_Delete = 305
        AccountList = 400
        AccountPositions = 401
        AccountPositionsRequest = 402
        AccountBalance = 403
        AccountBalanceRequest = 404
        PortfolioRequest = 405
        TransactionHistoryRequest = 406
        Charts = 410
        ChartsRequest = 411
        LimitOrderBook = 412
        ''' <summary>
        ''' Of the members from 900 up, only 900, 901, 902, 960 and 961 are refused a pool by
        ''' HasDataPool. For those five, Pools(...) raises KeyNotFoundException.
        ''' </summary>
        NDR_Order_Processing = 900
        NDR_ROBOT_Processing = 901
        NDR_ROBOT_Reconcile = 902

        NDR_News_Processing = 903
        NDR_Calendar_Processing = 906
        NDR_Alerts_Processing = 907
        NDR_Info_Central_Processing = 908
        'Order Related
        Order_Practice_Order = 960
        Order_Practice_Order_CleanUp = 961

        'Custom Request LinkRouter
        Custom_Request_Route = 1000
        Token_Refresh = 1001
    End Enum

    ''' <summary>
    ''' Maps a request subtype to its data subtype by stripping "Request" from the name and parsing
    ''' the rest. OptionChainRequest (205) gives "OptionChain" (204), and ChartsRequest gives
    ''' Charts. NewsRequest gives "News" and Equity_Top_List_Request gives "Equity_Top_List_";
    ''' neither is a member, so Parse throws and the input comes back unchanged. Names without
    ''' "Request" are returned as they are.
    ''' </summary>
    Public Shared Function ConvertRequestTypeToDataType(ByVal s As EnumServicesSubTypes) As EnumServicesSubTypes
        If s.ToString.Contains("Request") Then
            Dim tStr As String = s.ToString.Replace("Request", "")
            Try
                ' Parse ignores case and returns Object, which is converted implicitly to the enum
                ' return type.
                Return System.Enum.Parse(s.GetType, tStr, True)
            Catch
                ' Reached when the stripped name is not a member; the caller then gets the request
                ' subtype itself.
                Return s
            End Try
        End If

        Return s
    End Function


    ''' <summary>
    ''' Clears the lookup, option chain and expiration date pools, both data and request. Top list
    ''' pools are kept.
    ''' </summary>
    Public Sub CleanUpUsedDataPerLayoutChange()
        Dim sToBeCleanUps As New List(Of Integer)

        ' 202–207 are ProductLookup, ProductLookupRequest, OptionChain, OptionChainRequest,
        ' OptionExpiredates and OptionExpiredatesRequest. Each needs a pool, or the indexer below
        ' throws.
        sToBeCleanUps.AddRange({202, 203, 204, 205, 206, 207})
        '208, 209 IGNORE AS WE ONLY INSERT WORKING DATA FOR THIS

        For Each s As Integer In sToBeCleanUps
            Me._Pools(CType(s, EnumServicesSubTypes)).Items.Clear()
        Next

        sToBeCleanUps.Clear()

    End Sub
    ''' <summary>
    ''' Initialize gives each member of this enum its own empty collection in AppPools.
    ''' </summary>
    Public Enum EnumAppDataContainers
        App_Practice_Accounts
        App_Live_Accounts
        App_Account_Groups
    End Enum

    'Plugin Related
    Private _AppPools As New Dictionary(Of EnumAppDataContainers, ObservableCollection(Of BaseAbstract))
    ''' <summary>
    ''' Only the reference is read-only. Callers get the live dictionary and can change its entries.
    ''' </summary>
    Public ReadOnly Property AppPools As Dictionary(Of EnumAppDataContainers, ObservableCollection(Of BaseAbstract))
        Get
            Return _AppPools
        End Get

    End Property

    ''' <summary>
    ''' Filled once by Initialize with a pool for every subtype that HasDataPool accepts. Nothing in
    ''' this class adds or removes keys afterwards.
    ''' </summary>
    Private _Pools As New Dictionary(Of EnumServicesSubTypes, DataPool)

    Public ReadOnly Property Pools As Dictionary(Of EnumServicesSubTypes, DataPool)
        Get
            Return _Pools
        End Get
    End Property

    Private _LinkRouters As List(Of String)

    ''' <summary>
    ''' Per-subtype, per-account pools. Entries appear only when PoolsByAccountByType or
    ''' PoolsByAccount is read for a new key or account ID.
    ''' </summary>
    Private _PoolsByAccount As New Dictionary(Of EnumServicesSubTypes, Dictionary(Of String, DataPool))

    ''' <summary>
    ''' Returns the raw dictionary without creating anything, so subtypes never read through the
    ''' indexer are absent from it.
    ''' </summary>
    ReadOnly Property PoolsByAccountByTypeAll As Dictionary(Of EnumServicesSubTypes, Dictionary(Of String, DataPool))
        Get
            Return _PoolsByAccount
        End Get
    End Property
    ''' <summary>
    ''' Reading this indexer inserts an empty account dictionary for an unseen subtype. It therefore
    ''' never returns Nothing, but every lookup can grow _PoolsByAccount.
    ''' </summary>
    Default ReadOnly Property PoolsByAccountByType(ByVal key As EnumServicesSubTypes) As Dictionary(Of String, DataPool)
        Get
            If Not _PoolsByAccount.ContainsKey(key) Then
                _PoolsByAccount(key) = New Dictionary(Of String, DataPool)
            End If
            Return _PoolsByAccount(key)
        End Get
    End Property

    ''' <summary>
    ''' Builds a new collection on each read by flattening every account's items for the subtype, in
    ''' dictionary enumeration order. Adding to or removing from the result leaves the pools
    ''' untouched; the items themselves are the same objects.
    ''' </summary>
    ReadOnly Property PoolsByAccountByTypeConcat(ByVal key As EnumServicesSubTypes) As GSObservableCollection
        Get
            Dim myGSOCCollection As New GSObservableCollection
            For Each di As KeyValuePair(Of String, DataPool) In PoolsByAccountByType(key)
                For Each item As BaseAbstract In di.Value.Items
                    myGSOCCollection.Add(item)
                Next
            Next

            Return myGSOCCollection
        End Get
    End Property

    ''' <summary>
    ''' Creates and stores an empty DataPool the first time an account ID is seen, so callers can
    ''' always add to the returned pool.
    ''' </summary>
    ReadOnly Property PoolsByAccount(ByVal key As EnumServicesSubTypes, ByVal AccountID As String) As DataPool
        Get
            If Not PoolsByAccountByType(key).ContainsKey(AccountID) Then
                PoolsByAccountByType(key)(AccountID) = New DataPool
            End If

            Return _PoolsByAccount(key)(AccountID)
        End Get
    End Property

    ''' <summary>
    ''' Drops every account's pool for the subtype. The next read recreates an empty one, and pools
    ''' already handed out stay with their holders but are no longer reached through the manager.
    ''' </summary>
    Public Sub ClearPoolsByAccount(key As EnumServicesSubTypes)
        PoolsByAccountByType(key).Clear()
    End Sub

    ''' <summary>
    ''' The PoolOf shortcuts without an account read Pools directly and share its
    ''' KeyNotFoundException for subtypes without a pool.
    ''' </summary>
    ReadOnly Property PoolOfCharts As DataPool
        Get
            Return Pools(EnumServicesSubTypes.Charts)
        End Get
    End Property

    ReadOnly Property PoolOfChartsRequest As DataPool
        Get
            Return Pools(EnumServicesSubTypes.ChartsRequest)
        End Get
    End Property

    ''' <summary>
    ''' Per-account shortcuts like this go through PoolsByAccount, so reading one for an unseen
    ''' account ID creates an empty pool.
    ''' </summary>
    ReadOnly Property PoolOfAccountBalance(ByVal AccountID As String) As DataPool
        Get
            Return PoolsByAccount(EnumServicesSubTypes.AccountBalance, AccountID)
        End Get
    End Property

    ReadOnly Property PoolOfAccountLists As DataPool
        Get
            Return Pools(EnumServicesSubTypes.AccountList)
        End Get
    End Property
    ReadOnly Property PoolOfOrderList(ByVal AccountID As String) As DataPool
        Get
            Return PoolsByAccount(EnumServicesSubTypes.OrderList, AccountID)
        End Get
    End Property
    ReadOnly Property PoolOfOrderListRequest As DataPool
        Get
            Return Pools(EnumServicesSubTypes.OrderListRequest)
        End Get
    End Property





    ReadOnly Property PoolOfOrderQue(ByVal AccountID As String) As DataPool
        Get
            Return PoolsByAccount(EnumServicesSubTypes.Order_Que, AccountID)
        End Get
    End Property

    ReadOnly Property PoolOfPreparedOrders(ByVal AccountID As String) As DataPool
        Get
            Return PoolsByAccount(EnumServicesSubTypes.Prepared_Orders, AccountID)
        End Get
    End Property


    ReadOnly Property PoolOfAccountPositions(ByVal AccountID As String) As DataPool
        Get
            Return PoolsByAccount(EnumServicesSubTypes.AccountPositions, AccountID)
        End Get
    End Property

    ReadOnly Property PoolOfAccountPositionRequest As DataPool
        Get
            Return Pools(EnumServicesSubTypes.AccountPositionsRequest)
        End Get
    End Property

    ReadOnly Property PoolOfOptionChainRequest As DataPool
        Get
            Return Pools(EnumServicesSubTypes.OptionChainRequest)
        End Get
    End Property

    ReadOnly Property PoolOfOptionChain As DataPool
        Get
            Return Pools(EnumServicesSubTypes.OptionChain)
        End Get
    End Property


    ReadOnly Property PoolOfProductLookUp As DataPool
        Get
            Return Pools(EnumServicesSubTypes.ProductLookup)
        End Get
    End Property

    ReadOnly Property PoolOfOptionExpiredates As DataPool
        Get
            Return Pools(EnumServicesSubTypes.OptionExpiredates)
        End Get
    End Property

    ReadOnly Property PoolOfProductLookUpRequest As DataPool
        Get
            Return Pools(EnumServicesSubTypes.ProductLookupRequest)
        End Get
    End Property
    ReadOnly Property PoolOfAlerts As DataPool
        Get
            Return Pools(EnumServicesSubTypes.Alerts)
        End Get
    End Property
    ReadOnly Property PoolOfQuotes As DataPool
        Get
            Return Pools(EnumServicesSubTypes.Quote)
        End Get
    End Property

    ReadOnly Property PoolOfLimitOrderBook As DataPool
        Get
            Return Pools(EnumServicesSubTypes.LimitOrderBook)
        End Get
    End Property
    ReadOnly Property PoolOfTopListQuotes As DataPool
        Get
            Return Pools(EnumServicesSubTypes.Equity_Top_List)
        End Get
    End Property

    ''' <summary>
    ''' Every exception in here is logged and not rethrown, so a failing update leaves the pools as
    ''' they were.
    ''' </summary>
    Public Sub ProcessDataFromProvider(ByVal e As DataRouter)
        Try
            ' Dispatches on the reply's service path. Only the cases below get special handling;
            ' every other path goes through Update when the reply is error-free and carries data.
            Select Case e.ServicePath
                Case EnumServicesSubTypes.Quote_Pending_Approval

                    ' Each successful approval reply consumes the oldest pending quote at index 0.
                    ' A failed reply leaves the pending list as it is.
                    If Not e.HasErrors Then
                        Pools(EnumServicesSubTypes.Quote_Pending_Approval).Items.RemoveAt(0)
                    End If
                Case EnumServicesSubTypes.Order_Que_Cancel, EnumServicesSubTypes.Order_Que
                    ' Order queue replies are forwarded whenever data is present, even when the
                    ' reply has errors.
                    If e.Data IsNot Nothing Then
                        Update(e.Data)
                    End If
                ' Token refresh replies do nothing here and so never reach Case Else.
                Case EnumServicesSubTypes.Token_Refresh

                Case EnumServicesSubTypes.AccountPositions, EnumServicesSubTypes.AccountPositionsRequest
                    ' Positions go to the overload taking the original request even on errors or
                    ' Nothing data. That overload then only purges marked items and recalculates.
                    Update(CType(e.Data, IEnumerable(Of AccountPosition)), CType(e.OriginalRequestObject, AccountPositionRequest))
                Case Else
                    If Not e.HasErrors AndAlso (e.Data IsNot Nothing) Then
                        Update(e.Data)
                    Else
                        ' A failed or empty chart reply still purges chart requests already marked
                        ' for removal, so old requests do not pile up.
                        If e.ServicePath = EnumServicesSubTypes.Charts OrElse e.ServicePath = EnumServicesSubTypes.ChartsRequest Then
                            Me.PoolOfChartsRequest.RemoveAllByMarkedForRemoval()

                        End If

                    End If

            End Select


        Catch ex As Exception
            Master.Applications.Monitor.LogEvent(New LogEvent("ProcessDataFromProvider", e?.ServicePath & " - " & ex.Message & " - " & ex.StackTrace, " Error", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.DontCare, "ProcessDataFromProvider10001"))
        End Try

    End Sub

    ''' <summary>
    ''' Removes one subscriber key from the top list quote, then purges unsubscribed items from the
    ''' pool. Nothing is ignored.
    ''' </summary>
    Public Sub UnSubscribe(ByVal e As EquityTopListQuote, ByVal Key As String)
        If e Is Nothing Then Exit Sub

        With PoolOfTopListQuotes
            .UnSubscribe(e, Key)
            .RemoveAllUnSubscribed()
        End With

    End Sub

    Public Sub UnSubscribe(ByVal e As Quote, ByVal Key As String)
        If e Is Nothing Then Exit Sub

        With PoolOfQuotes
            .UnSubscribe(e, Key)
            .RemoveAllUnSubscribed()
        End With

    End Sub

    ''' <summary>
    ''' Unsubscribes the whole batch first and purges once, instead of purging after each quote.
    ''' </summary>
    Public Sub UnSubscribe(ByVal q As IEnumerable(Of Quote), ByVal Key As String)

        For Each subscribedQuote As Quote In q
            PoolOfQuotes.UnSubscribe(subscribedQuote, Key)
        Next

        PoolOfQuotes.RemoveAllUnSubscribed()

    End Sub

    ''' <summary>
    ''' Only AccountPositionsRequest has an effect. It re-binds every practice account's positions
    ''' to the pooled quote for each symbol and recalculates them.
    ''' </summary>
    Friend Sub UpdatePracticeAccountCollection(t As EnumServicesSubTypes, DataOwnerKey As String)


        If t = EnumServicesSubTypes.AccountPositionsRequest Then

            Dim tConList As EnumServicesSubTypes = ConvertRequestTypeToDataType(t)

            Dim mySingletons As New Dictionary(Of String, Quote)  'Removes any overhead/allocations associated with extra singletons for the same quote symbol

            For Each di As KeyValuePair(Of String, DataPool) In Me.PoolsByAccountByType(EnumServicesSubTypes.AccountPositions)

                ' The dictionary key is the account ID; non-practice accounts are skipped.
                If AccountBase.IsPracticeAccount(di.Key) Then

                    Dim myWorkGoodForPracticeAccounts As GSObservableCollection = di.Value.Items

                    Dim myList As List(Of BaseAbstract) = (From l In myWorkGoodForPracticeAccounts
                         Where CType(l, AccountBase) IsNot Nothing).ToList

                    Dim needUpdates As Boolean

                    With myList

                        Dim myQuote As Quote
                        Dim myQuoteKey As String

                        .ForEach(Sub(x)

                                     ' Only items implementing both interfaces are handled, and
                                     ' they are then treated as AccountPosition.
                                     If TypeOf x Is IConvertToQuote AndAlso TypeOf x Is IRecaluteUsingCurrentQuote Then
                                         myQuote = CType(x, AccountPosition).InnerQuote

                                         myQuoteKey = myQuote.symbol.ToUpper

                                         ' The first position with a given upper-cased symbol
                                         ' resolves the pooled quote, registering it under
                                         ' DataOwnerKey if absent. Later positions with that
                                         ' symbol reuse the same instance, so five positions in
                                         ' "msft" and "MSFT" cost one pool lookup.
                                         If Not mySingletons.ContainsKey(myQuoteKey) Then
                                             mySingletons.Add(myQuoteKey, GetQuoteOrAdd(myQuote, DataOwnerKey))
                                         End If

                                         myQuote = mySingletons(myQuoteKey)

                                         ' The pooled quote's values are copied into the
                                         ' position's own inner quote, and then the position is
                                         ' recalculated against the pooled quote.
                                         CType(x, AccountPosition).InnerQuote.CopyFrom(myQuote)

                                         CType(x, IRecaluteUsingCurrentQuote).RecaluteUsingCurrentQuote(myQuote)

                                         needUpdates = True
                                     End If

                                 End Sub)
                    End With

                    ' At most one notification per account pool, and only when at least one
                    ' position was recalculated.
                    If needUpdates Then
                        di.Value.NotifyEndUpdate()
                    End If


                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' The argument only gates the work. Trades are placed on, and saved from, the robot
    ''' application's own root.
    ''' </summary>
    Public Sub Update(ByVal rg As RobotGroupRoot)
        ' Read before Try so the catch can unlock it.
        Dim myNewGroup As RobotGroupRoot = GetMaster.Applications.Robot.RobotRoot
        Try

            If Not rg Is Nothing Then
                ' Trade placement can dirty the root; it is saved only when IsDirty is set
                ' afterwards.
                GetMaster.Applications.Robot.PlaceTradesForAllTradeCandiates(myNewGroup)

                If myNewGroup.IsDirty Then
                    GetMaster.Applications.Robot.SaveItems()
                End If
            End If
        Catch ex As Exception
            Master.Applications.Monitor.LogEvent(New LogEvent("Update (RobotGroupRoot)", ex.Message & " - " & ex.StackTrace, " Error", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.DontCare, "UpdateRobotGroupRoot10001"))
            myNewGroup.Locked = False
            Exit Sub
        End Try
        ' Runs after success and when rg is Nothing. After an exception the root is only unlocked
        ' and keeps its unsaved changes.
        myNewGroup.MarkAsClean()
        myNewGroup.Locked = False
    End Sub

    ''' <summary>
    ''' Handles order queue and robot replies routed by service path. lastL records the last step
    ''' reached and is written into the log title as "Level N", which locates the failing step.
    ''' </summary>
    Public Sub Update(ByVal dr As DataRouter)
        Dim lastL As Integer
        Try

            Select Case dr.ServicePath
                Case EnumServicesSubTypes.Order_Que_Cancel, EnumServicesSubTypes.Order_Que
                    lastL = 105
                    Dim tOrder As Order
                    ' The original request is taken as an OrderBase; its accountID selects the
                    ' account's order queue pool.
                    Dim tReqOrder As OrderBase = CType(dr.OriginalRequestObject, OrderBase)
                    If TypeOf dr.OriginalRequestObject Is Order Then
                        lastL = 100
                        ' When the original request is an Order, the queued order is found by
                        ' matching its RootOrderGUID to the pooled order's ItemGUID.
                        Dim sGUID As String = CType(dr.OriginalRequestObject, Order).RootOrderGUID
                        tOrder = CType(PoolOfOrderQue(tReqOrder.accountID).Items.FirstOrDefault(Function(o) CType(o, Order) IsNot Nothing AndAlso CommonShared.StringEquals(CType(o, Order).ItemGUID, sGUID)), Order)
                    Else
                        lastL = 101
                        ' For any other request, the queued order is found by association with
                        ' either the original request or the returned data.
                        tOrder = CType(PoolOfOrderQue(tReqOrder.accountID).Items.FirstOrDefault(Function(o) CType(o, Order) IsNot Nothing AndAlso CType(o, Order).IsAssociated(CType(dr.OriginalRequestObject, OrderBase)) OrElse CType(o, Order).IsAssociated(CType(dr.Data, OrderBase))), Order)
                    End If
                    lastL = 1
                    If tOrder IsNot Nothing Then
                        With tOrder
                            If dr.ServicePath = EnumServicesSubTypes.Order_Que_Cancel Then
                                ' A cancel reply without a payload gets an empty OrderList, so
                                ' ProcessOrderResponse always sees a Cancel status for cancel
                                ' replies.
                                If dr.Data Is Nothing Then
                                    dr.Data = New OrderList
                                End If
                                lastL = 2
                                CType(dr.Data, OrderList).orderStatus = OrderBase.EnumOrderStatus.Cancel
                                lastL = 3
                            End If

                            ' Runs only when a queued order was found; otherwise the mismatch is
                            ' logged and processing continues.
                            Master.Applications.Order.ProcessOrderResponse(CType(dr.Data, OrderList), CType(dr.OriginalRequestObject, OrderBase), tOrder)

                            lastL = 4
                        End With
                    Else
                        Master.Applications.Monitor.LogEvent(New LogEvent("Update (DataRouter)", String.Format("Original ORder not associated {0} {1}", TryCast(dr.OriginalRequestObject, Order)?.orderId, tReqOrder.symbol), " Error", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.DontCare, "UpdateDataRouter10002"))

                        lastL = 5
                    End If

                    ' A failed reply resubmits the original request when it is an Order. A
                    ' successful one is passed on with the original order.
                    If dr.HasErrors Then
                        If TypeOf dr.OriginalRequestObject Is Order Then
                            GetMaster.Applications.Order.ResumbitFailedOrder(CType(dr.OriginalRequestObject, Order))
                        End If
                        lastL = 6
                    Else
                        GetMaster.Applications.Order.ProcessOrderResponseWithOriginalOrder(CType(dr.Data, OrderList), CType(dr.OriginalRequestObject, OrderBase))
                    End If

                    lastL = 7

                    ' The queue pool is notified on both the success and the error path.
                    PoolOfOrderQue(tReqOrder.accountID).NotifyEndUpdate()

                    lastL = 8
                ' No pool work for this path; only the level marker is set.
                Case EnumServicesSubTypes.NDR_Order_Processing
                    lastL = 9
                Case EnumServicesSubTypes.NDR_ROBOT_Processing
                    ' The payload is handed on as a RobotGroupRoot.
                    Update(CType(dr.Data, RobotGroupRoot))
                    lastL = 10
            End Select
        Catch ex As Exception
            Master.Applications.Monitor.LogEvent(New LogEvent("Update ( DataRouter )     Level " & lastL, dr?.ServicePath & " - " & ex.Message & " - " & ex.StackTrace, " Error", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.DontCare, "UpdateDataRouter10001)"))


        End Try

    End Sub

    ''' <summary>
    ''' Merges a returned chart chain into the chart pool by ID, then retires the matching request.
    ''' </summary>
    Public Sub Update(ByVal e As HistoricalDataPointChain)

        Dim tChain As HistoricalDataPointChain = Nothing

        tChain = CType(PoolOfCharts.Items.FirstOrDefault(Function(h) CType(h, HistoricalDataPointChain) IsNot Nothing AndAlso CommonShared.StringEquals(CType(h, HistoricalDataPointChain).ID, e.ID)), HistoricalDataPointChain)

        ' A new chain subscribes under its own owner key and is added as it is.
        If tChain Is Nothing Then
            'all working objects need to subscribe to its complted stack through this method
            e.Subscribe(e.DataOwnerKey)

            PoolOfCharts.Items.Add(e)
        Else
            ' An existing chain keeps its identity: the invalid flag and data are copied in, and
            ' the new owner key is subscribed alongside the existing ones.
            tChain.DataReturnedInvalid = e.DataReturnedInvalid

            tChain.Update(e)
            tChain.Subscribe(e.DataOwnerKey)
        End If


        ' tChain is set only when the chain already existed, so the integrity check runs only
        ' after a merge, not on a first insert.
        If tChain IsNot Nothing Then
            tChain.ApplyDataIntegrityCheck()
        End If

        'Root provider request removal if it is known
        Dim tReq As HistQuoteDataBaseRequest = CType(PoolOfChartsRequest.Items.FirstOrDefault(Function(h) CType(h, HistQuoteDataBaseRequest) IsNot Nothing AndAlso CommonShared.StringEquals(CType(h, HistQuoteDataBaseRequest).ID, e.ID)), HistQuoteDataBaseRequest)
        If tReq IsNot Nothing Then
            tReq.MarkForRemoval()
            If tReq.SaveChartToDisk Then
                Master.Applications.Data.SaveChartDatatoDisk(e)
            End If

        End If


        ' Notify first, then purge charts marked for removal.
        With PoolOfCharts
            .NotifyEndUpdate()
            .RemoveAllByMarkedForRemoval()
        End With


        'Weed out old pending requests for historical data
        PoolOfChartsRequest.RemoveAllByMarkedForRemoval()

    End Sub

    ''' <summary>
    ''' The first element's symbol and expiration decide the whole batch. If any pooled chain
    ''' already matches them, nothing in the batch is added. The pool is notified even for an empty
    ''' batch.
    ''' </summary>
    Public Sub Update(ByVal e As IEnumerable(Of OptionChain))

        If e.Count > 0 Then
            If Not PoolOfOptionChain.Items.Any(Function(c) CType(c, OptionChain).IsMatch(e.First.symbol, e.First.GetExpiration)) Then
                For Each ec As OptionChain In e
                    PoolOfOptionChain.AddIfNotExist(ec)
                Next
            End If
        End If

        PoolOfOptionChain.NotifyEndUpdate()


    End Sub
    ''' <summary>
    ''' Replaces the expiration dates wholesale. Each reply is a full list, and the old dates are
    ''' cleared before adding.
    ''' </summary>
    Public Sub Update(ByVal e As IEnumerable(Of OptionChainExpirationDate))
        PoolOfOptionExpiredates.Items.Clear()

        For Each ec As OptionChainExpirationDate In e
            PoolOfOptionExpiredates.AddIfNotExist(ec)
        Next


        PoolOfOptionExpiredates.NotifyEndUpdate()


    End Sub

    ''' <summary>
    ''' Replaces lookup results wholesale, the same way as expiration dates.
    ''' </summary>
    Public Sub Update(ByVal e As IEnumerable(Of ProductLookUp))
        PoolOfProductLookUp.Items.Clear()
        For Each ec As ProductLookUp In e
            PoolOfProductLookUp.AddIfNotExist(ec)
        Next


        PoolOfProductLookUp.NotifyEndUpdate()
    End Sub

    ''' <summary>
    ''' A single order is merged without pruning, so orders missing from this one-item list are
    ''' kept.
    ''' </summary>
    Public Sub Update(ByVal e As OrderList)

        Update(New List(Of OrderList)({e}), False)


    End Sub

    ''' <summary>
    ''' A full order list for an account prunes orders the broker no longer reports.
    ''' </summary>
    Public Sub Update(e As IEnumerable(Of OrderList))
        Update(e, True)
    End Sub

    ''' <summary>
    ''' Merges orders for one account, taken from the first element along with its broker ID, so
    ''' every element is expected to belong to that account.
    ''' </summary>
    Private Sub Update(ByVal e As IEnumerable(Of OrderList), ByVal ProcessOrderStatusForHistory As Boolean)
        If e.Count > 0 Then
            Dim myAccount As String = e.ElementAtOrDefault(0).accountID
            Dim myBrokerID As String = e.ElementAtOrDefault(0).BrokerID

            Dim needToRemove = False

            ' Pruning: a pooled order for the same broker that matches no incoming order by ID and
            ' account is removed. With orders 1, 2 and 3 pooled and a batch of 1 and 3, order 2 is
            ' removed. Orders from other brokers are untouched.
            If ProcessOrderStatusForHistory Then
                PoolOfOrderList(myAccount).Items.Where(Function(x) CType(x, OrderList) IsNot Nothing AndAlso CommonShared.StringEquals(CType(x, OrderList).BrokerID, myBrokerID)).ToList.ForEach(Sub(x)
                                                                                                                                                                                                      If Not e.Any(Function(p) p IsNot Nothing AndAlso p.IsTheSameByOrderIDAndAccount(CType(x, OrderList))) Then
                                                                                                                                                                                                          needToRemove = True
                                                                                                                                                                                                          CType(x, OrderList).MarkForRemoval()
                                                                                                                                                                                                      End If
                                                                                                                                                                                                  End Sub)

                If needToRemove Then PoolOfOrderList(myAccount).RemoveAllByMarkedForRemoval()

            End If

            needToRemove = False

            For Each em As OrderList In e
                ' Cancelled incoming orders are marked for removal; live ones have their Quote
                ' bound to the single pooled quote for the instrument.
                If em.IsCancelled Then
                    needToRemove = True
                    em.MarkForRemoval()
                Else
                    em.Quote = GetQuoteOrAdd(em.ConvertToQuote)
                End If

                Dim tBaseOrder As OrderList = CType(PoolOfOrderList(myAccount).Items.FirstOrDefault(Function(o) CType(o, OrderList) IsNot Nothing AndAlso CType(o, OrderList).IsTheSameByOrderIDAndAccount(em)), OrderList)

                ' A new live order is added as a copy, so the pool never holds the caller's
                ' object. Cancelled new orders are not added at all.
                If tBaseOrder Is Nothing Then
                    If Not em.IsCancelled Then
                        PoolOfOrderList(myAccount).Items.Add(CType(em, OrderList).Copy)
                    End If

                Else
                    ' An existing order is updated in place, so references held elsewhere see the
                    ' new values.
                    CType(tBaseOrder, OrderList).CopyFrom(CType(em, OrderList))
                End If


            Next

            If needToRemove Then PoolOfOrderList(myAccount).RemoveAllByMarkedForRemoval()

            ' Queued parent orders still waiting on fills are matched against this batch by order
            ' ID. The matching child order is passed on to the order application.
            Dim tOQ As List(Of Order) = (From oq In PoolOfOrderQue(myAccount).Items Where CType(oq, Order) IsNot Nothing AndAlso CType(oq, Order).HasUnFilledOrders()).Cast(Of Order).ToList

            If tOQ IsNot Nothing AndAlso tOQ.Any Then

                tOQ.ForEach(Sub(f)
                                If f IsNot Nothing Then
                                    Dim tOL As OrderList = e.FirstOrDefault(Function(ol) ol IsNot Nothing AndAlso f.IsAssociatedAndWaitingForFill(ol.orderId))
                                    If tOL IsNot Nothing AndAlso f IsNot Nothing Then
                                        Master.Applications.Order.ProcessOrderResponseWithParentWaitingOnResponse(tOL, f)
                                    End If
                                End If
                            End Sub)
            End If

            PoolOfOrderList(myAccount).NotifyEndUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Upsert for the account list: existing accounts are updated in place and unknown ones added,
    ''' with one notification at the end.
    ''' </summary>
    Public Sub Update(ByVal e As IEnumerable(Of Account))
        For Each selectedAccount As Account In e
            If Not PoolOfAccountLists.UpdateIfExist(selectedAccount) Then
                PoolOfAccountLists.Items.Add(selectedAccount)
            End If
        Next

        PoolOfAccountLists.NotifyEndUpdate()
    End Sub
    ''' <summary>
    ''' Upsert per balance into that balance's own account pool. An intraday update is requested for
    ''' each balance, and each account pool is notified inside the loop.
    ''' </summary>
    Public Sub Update(ByVal e As IEnumerable(Of AccountBalance))
        If e.Count > 0 Then
            For Each selectedAccount As AccountBalance In e

                If Not PoolOfAccountBalance(selectedAccount.accountID).UpdateIfExist(selectedAccount) Then

                    PoolOfAccountBalance(selectedAccount.accountID).Items.Add(selectedAccount)

                End If

                Master.Applications.Order.RequestIntradayUpdate(selectedAccount)

                PoolOfAccountBalance(selectedAccount.accountID).NotifyEndUpdate()
            Next
        End If

    End Sub

    ''' <summary>
    ''' Iterates a snapshot from ToList so removing from o does not disturb the loop. Null entries
    ''' are skipped, and every other entry is read as AccountBase.
    ''' </summary>
    Public Sub RemoveItemsByAccountID(ByVal o As GSObservableCollection, ByVal AccountID As String)

        o.ToList.ForEach(Sub(r)
                             If Not r Is Nothing Then
                                 If CommonShared.StringEquals(CType(r, AccountBase).accountID, AccountID) Then
                                     o.Remove(r)
                                 End If
                             End If
                         End Sub)

    End Sub

    ''' <summary>
    ''' Without a request, one is built from the first position's account and broker.
    ''' </summary>
    Public Sub Update(ByVal e As IEnumerable(Of AccountPosition))
        Update(e, Nothing)

    End Sub
    ''' <summary>
    ''' e is taken as the full position list of one account, split by broker. Positions in the pool
    ''' from other brokers in the same account are left as they are. Every exception is logged and
    ''' the pool is notified, though a failure part way leaves the pool partly merged.
    ''' </summary>
    Public Sub Update(ByVal e As IEnumerable(Of AccountPosition), ByVal r As AccountPositionRequest)
        'e should contain all the same account positions by Account of the request

        Try

            ' A request built from the first position makes its account and broker decide which
            ' pool and broker are reconciled.
            If r Is Nothing AndAlso Not e.Count = 0 Then


                r = New AccountPositionRequest(New Account(e(0).accountID, e(0).BrokerID))

            End If

            ' Empty input with no request gives no account to work on, so nothing happens.
            If r Is Nothing Then Exit Sub

            Dim tAccountPositionsPool As DataPool = PoolOfAccountPositions(r.accountID)

            If tAccountPositionsPool Is Nothing Then Exit Sub

            ' An empty list does not clear positions. It only purges items already marked,
            ' re-binds quotes and notifies.
            If e Is Nothing OrElse e.Count = 0 Then

                With tAccountPositionsPool
                    .RemoveAllByMarkedForRemoval()
                    BindOptionChainToAccountPosition(tAccountPositionsPool)
                    .NotifyEndUpdate()
                End With

            Else
                Dim myRequestBrokerID As String = r.BrokerID

                ' Incoming positions marked for removal act as delete commands: any pooled
                ' position that IsTheSame as one of them is marked and purged first.
                If e.Any(Function(p) CType(p, AccountPosition).MarkedForRemoval) Then
                    e.ForEach(Sub(p)
                                  If p.MarkedForRemoval Then
                                      tAccountPositionsPool.Items.ForEach(Sub(x)
                                                                              If CType(x, AccountPosition) IsNot Nothing AndAlso CType(x, AccountPosition).IsTheSame(p) Then
                                                                                  x.MarkForRemoval()
                                                                              End If
                                                                          End Sub)
                                  End If
                              End Sub)

                    tAccountPositionsPool.RemoveAllByMarkedForRemoval()

                End If

                ' Pooled positions for the request's broker that are missing from e are marked.
                ' With X and Y from broker B and Z from broker C pooled, a B reply of X removes Y,
                ' updates X and keeps Z.
                tAccountPositionsPool.Items.ForEach(Sub(p)
                                                        Dim myAccountPosition As AccountPosition = CType(p, AccountPosition)
                                                        If myAccountPosition IsNot Nothing AndAlso myAccountPosition.IsSameBroker(myRequestBrokerID) AndAlso Not e.Any(Function(f) f IsNot Nothing AndAlso CType(f, AccountPosition).IsTheSame(myAccountPosition)) Then
                                                            myAccountPosition.MarkForRemoval()
                                                        End If
                                                    End Sub)

                ' Marked incoming positions are never added; the rest are updated in place or
                ' appended.
                For Each selectedAccount As AccountPosition In e
                    If Not selectedAccount.MarkedForRemoval AndAlso Not tAccountPositionsPool.UpdateIfExist(selectedAccount) Then
                        tAccountPositionsPool.Items.Add(selectedAccount)
                    End If
                Next

                tAccountPositionsPool.RemoveAllByMarkedForRemoval()

                ' Runs after the purge, so only surviving positions are re-bound to pooled quotes.
                BindOptionChainToAccountPosition(tAccountPositionsPool)

                tAccountPositionsPool.NotifyEndUpdate()

            End If

        Catch ex As Exception
            Master.Applications.Monitor.LogEvent(New LogEvent("Update (AccountPosition)", ex.Message & " - " & ex.StackTrace, " Error", Master.DataSourceContext.Route.ToString, BaseMonitoring.EnumRecordStyle.DontCare, "UpdateAccountPosition10001"))
            ' The pool is notified even after a failure, so listeners see whatever was merged.
            If r IsNot Nothing Then
                PoolOfAccountPositions(r.accountID).NotifyEndUpdate()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Treats every item in the pool as an AccountPosition.
    ''' </summary>
    Private Sub BindOptionChainToAccountPosition(ByVal d As DataPool)


        If d.Items.Count > 0 Then

            d.Items.ForEach(Sub(x)
                                BindOptionChainToAccountPosition(CType(x, AccountPosition))
                            End Sub)

        End If

    End Sub
    Private Sub BindOptionChainToAccountPosition(ByVal a As AccountPosition)

        If Not a.MarkedForRemoval Then
            ' Positions marked for removal are skipped. The others are recalculated against the
            ' pooled quote, and their inner quote is added to the quote pool with no owner key if
            ' it is missing.
            a.RecaluteUsingCurrentQuote(GetQuoteOrAdd(a.InnerQuote))
        End If

    End Sub

    ''' <summary>
    ''' Convenience overload that adds a missing quote without an owner key.
    ''' </summary>
    Public Function GetQuoteOrAdd(ByVal q As Quote) As Quote
        Return GetQuoteOrAdd(q, Nothing)
    End Function
    Public Function GetLimitOrderBookOrAdd(ByVal q As LimitOrderBook) As LimitOrderBook
        Return GetLimitOrderBookOrAdd(q, Nothing)
    End Function

    Public Function QuoteDJI() As Quote
        Return QuoteDJI(Nothing)
    End Function

    ''' <summary>
    ''' Builds a standard quote for the primary provider's index symbol and resolves it through the
    ''' pool, so repeated calls share one pooled instance. The Nasdaq and S&amp;P 500 functions
    ''' below work the same way.
    ''' </summary>
    Public Function QuoteDJI(ByVal e As IDataSourceContext) As Quote
        Return GetQuoteOrAdd(New Quote(Master.PrimaryProvider.QuoteDJI, Abstracts.Quote.EnumType.Standard, e))

    End Function

    Public Function QuoteNasdaq() As Quote
        Return QuoteNasdaq(Nothing)
    End Function

    Public Function QuoteNasdaq(ByVal e As IDataSourceContext) As Quote
        Return GetQuoteOrAdd(New Quote(Master.PrimaryProvider.QuoteNASD, Abstracts.Quote.EnumType.Standard, e))


    End Function

    Public Function QuoteSP500() As Quote
        Return QuoteSP500(Nothing)
    End Function

    Public Function QuoteSP500(ByVal e As IDataSourceContext) As Quote
        Return GetQuoteOrAdd(New Quote(Master.PrimaryProvider.QuoteSPX, Abstracts.Quote.EnumType.Standard, e))


    End Function


    ''' <summary>
    ''' Returns the pooled book that IsTheSame as q. Otherwise q itself is added under OwnerKey and
    ''' returned.
    ''' </summary>
    Public Function GetLimitOrderBookOrAdd(ByVal q As LimitOrderBook, ByVal OwnerKey As String) As LimitOrderBook

        Dim tLimitOrderBook As BaseAbstract = PoolOfLimitOrderBook.Items.FirstOrDefault(Function(e) CType(e, LimitOrderBook) IsNot Nothing AndAlso CType(e, LimitOrderBook).IsTheSame(q))

        If tLimitOrderBook Is Nothing Then
            PoolOfLimitOrderBook.AddIfNotExist(q, OwnerKey)
            Return q
        End If

        Return CType(tLimitOrderBook, LimitOrderBook)
    End Function
    ''' <summary>
    ''' Core of the single-instance rule: callers get the existing pooled quote when one IsTheSame,
    ''' otherwise q is added and returned. Values reach every holder because later updates use
    ''' CopyFrom on that instance.
    ''' </summary>
    Public Function GetQuoteOrAdd(ByVal q As Quote, ByVal OwnerKey As String) As Quote

        Dim tQuote As Quote = CType(PoolOfQuotes.Items.FirstOrDefault(Function(e) CType(e, Quote) IsNot Nothing AndAlso CType(e, Quote).IsTheSame(q)), Quote)
        If tQuote Is Nothing Then
            PoolOfQuotes.AddIfNotExist(q, OwnerKey)
            Return q
        End If

        Return tQuote
    End Function
    ''' <summary>
    ''' Lookup only: the pooled match, or q itself when none exists, without adding anything.
    ''' </summary>
    Public Function GetOrReturnSame(ByVal q As Quote) As Quote
        Dim tQuote As Quote = CType(PoolOfQuotes.Items.FirstOrDefault(Function(e) CType(e, Quote) IsNot Nothing AndAlso CType(e, Quote).IsTheSame(q)), Quote)

        If tQuote Is Nothing Then
            Return q
        Else
            Return tQuote
        End If
    End Function

    ''' <summary>
    ''' Offers every quote to every chart chain, and each chain appends the quotes its CanAppend
    ''' accepts.
    ''' </summary>
    Public Sub UpdateHistoricalData(ByVal e As IEnumerable(Of Quote))
        ' Eleven or more quotes are spread over Parallel.For; ten or fewer run in a plain loop.
        If e.LongCount > 10 Then

            Parallel.For(0, e.LongCount, Sub(index)
                                             Dim tQuote As Quote = e(index)
                                             PoolOfCharts.Items.ForLoopParallelSafe(Sub(h)
                                                                                        If h IsNot Nothing Then
                                                                                            With CType(h, HistoricalDataPointChain)
                                                                                                If .CanAppend(tQuote) Then
                                                                                                    .Append(tQuote)
                                                                                                End If
                                                                                            End With
                                                                                        End If
                                                                                    End Sub)
                                         End Sub)

        Else
            For Each q As Quote In e


                PoolOfCharts.Items.ForLoopParallelSafe(Sub(h)
                                                           If h IsNot Nothing Then
                                                               With CType(h, HistoricalDataPointChain)
                                                                   If .CanAppend(q) Then
                                                                       .Append(q)
                                                                   End If
                                                               End With
                                                           End If
                                                       End Sub)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Merges streamed order books. Existing books are updated in place, and valid new ones are
    ''' added as copies.
    ''' </summary>
    Public Sub Update(e As IEnumerable(Of StreamingObject(Of LimitOrderBook)))
        Dim tFound As Boolean
        Dim tRemoval As Boolean
        Dim tBaseQuote As LimitOrderBook

        For Each eo As StreamingObject(Of LimitOrderBook) In e


            ' One marked source is enough to trigger a single purge after the loop.
            If Not tRemoval AndAlso eo.Source.MarkedForRemoval Then
                tRemoval = True
            End If

            tBaseQuote = CType(PoolOfLimitOrderBook.Items.FirstOrDefault(Function(ee) CType(ee, LimitOrderBook) IsNot Nothing AndAlso CType(ee, LimitOrderBook).IsTheSame(eo.Source)), LimitOrderBook)

            ' tFound is set for any unmatched book, even an invalid one that is not added, so
            ' NotifyChange can fire without a new item.
            If tBaseQuote Is Nothing Then
                tFound = True
                If eo.Source.IsValid Then
                    PoolOfLimitOrderBook.Items.Add(eo.Source.Copy)
                End If
            Else
                With tBaseQuote
                    .CopyFrom(eo.Source)
                End With
            End If
        Next

        If tRemoval Then PoolOfLimitOrderBook.RemoveAllByMarkedForRemoval()

        ' Refreshes the level-2 snapshot before listeners are notified.
        SnapShotSteamingLimitOrderBookData()

        If tFound Then PoolOfLimitOrderBook.NotifyChange()

        PoolOfLimitOrderBook.NotifyEndUpdate()

    End Sub

    Private Sub SnapShotSteamingLimitOrderBookData()
        Master.Applications.Data.SnapShotLevel2StreamingData()
    End Sub


    ''' <summary>
    ''' Streamed quotes follow the same merge pattern as order books. Unlike books, every unmatched
    ''' quote is added as a copy, with no IsValid check.
    ''' </summary>
    Public Sub Update(ByVal e As IEnumerable(Of StreamingObject(Of Quote)))
        Dim tFound As Boolean
        Dim tRemoval As Boolean
        Dim tBaseQuote As Quote

        For Each eo As StreamingObject(Of Quote) In e
            ' Flags are set on the source before the copy or CopyFrom, so the pooled quote carries
            ' them.
            With eo.Source
                .IsDataReady = True
                .PendingApproval = False
            End With

            If Not tRemoval AndAlso eo.Source.MarkedForRemoval Then
                tRemoval = True
            End If

            tBaseQuote = CType(PoolOfQuotes.Items.FirstOrDefault(Function(ee) CType(ee, Quote) IsNot Nothing AndAlso CType(ee, Quote).IsTheSame(eo.Source)), Quote)

            If tBaseQuote Is Nothing Then
                tFound = True
                PoolOfQuotes.Items.Add(eo.Source.Copy)
            Else
                With tBaseQuote
                    .CopyFrom(eo.Source)
                End With
            End If
        Next

        ' Ticks are saved from the sources, not from the pooled instances.
        Me.SaveTicksToDataBase(e.Select(Function(q) q.Source).ToList)

        If tRemoval Then PoolOfQuotes.RemoveAllByMarkedForRemoval()

        ' Chart appending is skipped when no chart chain exists.
        If PoolOfCharts.Items.Count > 0 Then
            UpdateHistoricalData(e.Select(Function(o) o.Source).ToList)
        End If

        SnapShotSteamingLevel1ManagedData()


        If tFound Then PoolOfQuotes.NotifyChange()

        PoolOfQuotes.NotifyEndUpdate()

    End Sub

    ''' <summary>
    ''' Upsert for top list quotes. New ones are added as the caller's objects, without copying.
    ''' </summary>
    Public Sub Update(ByVal e As IEnumerable(Of EquityTopListQuote))
        Dim tFound As Boolean
        Dim tRemoval As Boolean

        For Each eo As EquityTopListQuote In e
            If Not tRemoval AndAlso eo.MarkedForRemoval Then
                tRemoval = True
            End If

            If Not PoolOfTopListQuotes.UpdateIfExist(eo) Then
                tFound = True
                PoolOfTopListQuotes.Items.Add(eo)
            End If
        Next

        If tRemoval Then PoolOfTopListQuotes.RemoveAllByMarkedForRemoval()

        If tFound Then PoolOfTopListQuotes.NotifyChange()

        PoolOfTopListQuotes.NotifyEndUpdate()

    End Sub
    ''' <summary>
    ''' Merges plain quote updates. Each quote gets final settings, readiness flags and Eastern time
    ''' before it is merged.
    ''' </summary>
    Public Sub Update(ByVal e As IEnumerable(Of Quote))
        Dim tList As List(Of Quote) = e.ToList()

        tList.ForEach(Sub(z)
                          If z IsNot Nothing Then
                              z.ApplyFinalSettings()
                          End If
                      End Sub)

        Dim tFound As Boolean
        Dim tRemoval As Boolean

        For Each eo As Quote In e
            ' A failure on one quote is swallowed, and the loop continues with the next.
            Try
                If eo IsNot Nothing Then
                    With eo
                        .IsDataReady = True
                        .PendingApproval = False
                        .SetProcessedOnce(True)
                        ' Converts the quote's time through Abstracts.TimeZone.GetTimeEst before
                        ' merging.
                        .DateTime = Abstracts.TimeZone.GetTimeEst(.DateTime)
                    End With

                    If eo.MarkedForRemoval Then
                        tRemoval = True
                    End If

                    If Not PoolOfQuotes.UpdateIfExist(eo) Then
                        tFound = True
                        ' Adds only if the pool does not already hold the quote, so a failed
                        ' update never duplicates an entry.
                        If Not PoolOfQuotes.Items.Exist(eo) Then
                            PoolOfQuotes.Items.Add(eo)
                        End If
                    End If
                End If
            Catch

            End Try

        Next

        ' Ticks, chart appends and snapshots use the full input, including quotes skipped by the
        ' catch.
        Me.SaveTicksToDataBase(e)


        If tRemoval Then
            PoolOfQuotes.RemoveAllByMarkedForRemoval()
        End If

        If PoolOfCharts.Items.Count > 0 Then
            UpdateHistoricalData(e)
        End If

        SnapShotSteamingLevel1ManagedData()

        If tFound Then PoolOfQuotes.NotifyChange()

        PoolOfQuotes.NotifyEndUpdate()

    End Sub
    ''' <summary>
    ''' Level-1 snapshot first, then level-2, so every quote update also refreshes the order book
    ''' snapshot.
    ''' </summary>
    Private Sub SnapShotSteamingLevel1ManagedData()

        Master.Applications.Data.SnapShotLevel1StreamingData()

        SnapShotSteamingLimitOrderBookData()

    End Sub
    ''' <summary>
    ''' Each quote goes through the watchlist overload, which subscribes to existing quotes.
    ''' </summary>
    Public Sub AddToRequest(ByVal e As ObservableCollection(Of Quote), ByVal SubscriberKey As String)
        For Each eQ As Quote In e
            AddToRequest(eQ, SubscriberKey)
        Next

    End Sub
    Public Sub AddToRequest(ByVal e As OptionChainExpirationDateRequest)

        AddToRequest(e, Nothing)

    End Sub

    Public Sub AddToRequest(ByVal e As OptionChainExpirationDateRequest, ByVal SubscriberKey As String)

        AddToRequestGeneric(EnumServicesSubTypes.OptionExpiredatesRequest, e, SubscriberKey)

    End Sub

    Public Sub AddToRequest(ByVal e As ProductLookUpRequest)

        AddToRequest(e, Nothing)

    End Sub
    Public Sub AddToRequest(ByVal e As ProductLookUpRequest, ByVal SubscriberKey As String)

        AddToRequestGeneric(EnumServicesSubTypes.ProductLookupRequest, e, SubscriberKey)


    End Sub

    Public Sub AddToRequest(ByVal e As OrderListRequest)

        AddToRequest(e, Nothing)

    End Sub

    Public Sub AddToRequest(ByVal e As OrderListRequest, ByVal SubscriberKey As String)

        ' Requests without a broker ID are ignored.
        If e Is Nothing OrElse String.IsNullOrEmpty(e.BrokerID) Then Exit Sub

        ' Finished requests are purged first, so a completed request for the same account does not
        ' block a new one.
        Me.Pools(EnumServicesSubTypes.OrderListRequest).Items.RemoveAllMarkedForRemoval()

        ' At most one pending order list request per account and broker pair.
        If Not Me.Pools(EnumServicesSubTypes.OrderListRequest).Items.Any(Function(a) CType(a, OrderListRequest) IsNot Nothing AndAlso CType(a, OrderListRequest).accountID = e.accountID AndAlso CType(a, OrderListRequest).BrokerID = e.BrokerID) Then
            AddToRequestGeneric(EnumServicesSubTypes.OrderListRequest, e, SubscriberKey)

        End If

    End Sub

    Public Sub AddToRequest(ByVal e As AccountPositionRequest)
        AddToRequest(e, Nothing)
    End Sub

    Public Sub AddToRequest(ByVal e As AccountPositionRequest, ByVal SubscriberKey As String)
        AddToRequestGeneric(EnumServicesSubTypes.AccountPositionsRequest, e, SubscriberKey)

    End Sub

    Public Sub AddToRequest(ByVal e As AccountBalanceRequest)
        AddToRequest(e, Nothing)
    End Sub

    ''' <summary>
    ''' Stamps the pool's last request time without queueing anything.
    ''' </summary>
    Public Sub ResetLastTimeStampRequest(e As EnumServicesSubTypes)
        With Pools(e)
            .TimeStampLastRequestMade()
        End With
    End Sub

    Public Sub AddToRequest(ByVal e As AccountBalanceRequest, ByVal SubscriberKey As String)

        ' Purges marked balance requests so only live ones count in the duplicate check below.
        Me.Pools(EnumServicesSubTypes.AccountBalanceRequest).Items.RemoveAllMarkedForRemoval()

        If Not Me.Pools(EnumServicesSubTypes.AccountBalanceRequest).Items.Any(Function(a) CType(a, AccountBalanceRequest) IsNot Nothing AndAlso CType(a, AccountBalanceRequest).accountID = e.accountID) Then 'This HAS to evaluate to nothing and return true for a real request is placed

            AddToRequestGeneric(EnumServicesSubTypes.AccountBalanceRequest, e, SubscriberKey)

        End If


    End Sub


    ''' <summary>
    ''' Used For Quotes From Watchlist Type Manipulators
    ''' </summary>
    Public Sub AddToRequest(ByVal e As Quote, ByVal SubscriberKey As String)
        AddToRequest(e, True, SubscriberKey)
    End Sub

    Public Sub AddToRequest(ByVal e As EquityTopListRequest, ByVal SubscriberKey As String)
        AddToRequestGeneric(EnumServicesSubTypes.Equity_Top_List_Request, e, SubscriberKey)
    End Sub

    ''' <summary>
    ''' Shared queueing step: Nothing is ignored, otherwise the object is added under the owner key
    ''' and the pool's request time is stamped. A subtype without a pool raises
    ''' KeyNotFoundException.
    ''' </summary>
    Public Sub AddToRequestGeneric(ByVal t As EnumServicesSubTypes, ByVal e As SubscriptionObject, ByVal SubscriptionOwerKey As String)

        If e Is Nothing Then Exit Sub
        With Me.Pools(t)

            .AddIfNotExist(e, SubscriptionOwerKey)
            .TimeStampLastRequestMade()

        End With


    End Sub
    ''' <summary>
    ''' In this method only limited objects are subscribed to the data being whiped out...... DataPool.CleanupRequestDelegate
    ''' </summary>
    Public Sub AddToRequest(ByVal e As Quote, ByVal eSubscribe As Boolean, ByVal SubscriptionOwerKey As String)
        If e Is Nothing Then Exit Sub
        'Will only sub as the quote request owner at this level......All other objects use the subscribe method indirectly
        If Me.PoolOfQuotes.Exist(e) Then
            If eSubscribe Then
                Me.PoolOfQuotes.SubscribeToExistingItem(e, SubscriptionOwerKey)
            End If

        Else

            ' New quotes must pass IsValid before they enter the pool.
            If e.IsValid Then
                Me.PoolOfQuotes.AddIfNotExist(e, SubscriptionOwerKey)

                ' Pending quotes are also queued for approval. ProcessDataFromProvider removes one
                ' per successful approval reply.
                If e.PendingApproval Then
                    With Me.Pools(EnumServicesSubTypes.Quote_Pending_Approval)
                        .AddIfNotExist(e, SubscriptionOwerKey)
                        .TimeStampLastRequestMade()
                    End With
                End If

            End If

        End If

    End Sub

    Public Sub AddToRequest(ByVal e As HistQuoteDataBaseRequest, ByVal SubscriptionOwerKey As String)
        AddToRequest(e, True, SubscriptionOwerKey)
    End Sub

    Public Sub AddToRequest(ByVal e As HistQuoteDataBaseRequest, ByVal eSubscribe As Boolean, ByVal SubscriptionOwerKey As String)
        If e Is Nothing Then Exit Sub

        With Me.PoolOfChartsRequest

            ' Expired chart requests are marked and purged before the new one is added, so the
            ' request pool holds only live requests.
            .Items.ToList.ForEach(Sub(c)
                                      If c IsNot Nothing AndAlso CType(c, HistQuoteDataBaseRequest).IsExpired() Then
                                          c.MarkForRemoval()
                                      End If
                                  End Sub)

            .RemoveAllByMarkedForRemoval()

            .AddIfNotExist(e, SubscriptionOwerKey)

            .TimeStampLastRequestMade()
        End With

    End Sub

    ''' <summary>
    ''' Compares decimal strings by prefix. If t converts to 2, Quote (200) gives True and Alerts
    ''' (100) gives False. A type value of 1 matches both Alerts (100) and Custom_Request_Route
    ''' (1000).
    ''' </summary>
    Public Function IsSubService(ByVal t As EnumServicesTypes, ByVal subService As EnumServicesSubTypes) As Boolean
        Dim tTypeName = CType(subService, Integer).ToString
        Return tTypeName.StartsWith(CType(t, Integer).ToString)
    End Function

    Public Function ServiceMakesDataRequest(ByVal t As EnumServicesSubTypes) As Boolean
        ' Covers all 900-range members, the practice order members (960, 961),
        ' Custom_Request_Route and Token_Refresh.
        If t >= 900 Then Return False

        ' Data-side subtypes are filled by replies rather than by requests, so they report False.
        Select Case t
            Case EnumServicesSubTypes.AccountBalance, EnumServicesSubTypes.AccountPositions, EnumServicesSubTypes.OrderList
                Return False
            Case EnumServicesSubTypes.Prepared_Orders, EnumServicesSubTypes.Order_Practice_Order, EnumServicesSubTypes.Order_Practice_Order_CleanUp
                Return False
            Case EnumServicesSubTypes.Alerts, EnumServicesSubTypes.OptionChain, EnumServicesSubTypes.OptionExpiredates, EnumServicesSubTypes.ProductLookup, EnumServicesSubTypes.Charts
                Return False
            Case Else
                Return True
        End Select

    End Function

    ''' <summary>
    ''' True for subtypes that are handled only by processing.
    ''' </summary>
    Public Function HasDataPoolProcessingPathOnly(ByVal t As EnumServicesSubTypes) As Boolean
        Select Case t
            Case EnumServicesSubTypes.NDR_Order_Processing,
                 EnumServicesSubTypes.NDR_ROBOT_Processing,
                 EnumServicesSubTypes.NDR_ROBOT_Reconcile,
                 EnumServicesSubTypes.NDR_Alerts_Processing,
                 EnumServicesSubTypes.Order_Practice_Order,
                 EnumServicesSubTypes.Order_Practice_Order_CleanUp
                Return True
        End Select

        Return False

    End Function

    ''' <summary>
    ''' Decides which subtypes get a DataPool in Initialize. The five listed get none.
    ''' </summary>
    Public Function HasDataPool(ByVal t As EnumServicesSubTypes) As Boolean
        Select Case t
            Case EnumServicesSubTypes.NDR_Order_Processing,
                 EnumServicesSubTypes.NDR_ROBOT_Processing,
                 EnumServicesSubTypes.NDR_ROBOT_Reconcile,
                 EnumServicesSubTypes.Order_Practice_Order,
                 EnumServicesSubTypes.Order_Practice_Order_CleanUp
                Return False
        End Select

        Return True

    End Function
    Private Sub Initialize()
        Dim eT As EnumServicesSubTypes
        ' The public static fields of an enum type are its members, so this enumerates every
        ' EnumServicesSubTypes value.
        Dim tList As System.Reflection.FieldInfo() = EnumServicesSubTypes.Quote.GetType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
        For Each t As System.Reflection.FieldInfo In tList
            ' eT is only used for its type here. The member name is parsed case-sensitively back
            ' into a value.
            eT = System.Enum.Parse(eT.GetType, t.Name, False)

            If HasDataPool(eT) Then
                Me.Pools.Add(eT, New DataPool)
            End If

        Next

        Dim eP As EnumAppDataContainers
        ' The same reflection pass creates one collection per EnumAppDataContainers member.
        Dim tListP As System.Reflection.FieldInfo() = EnumAppDataContainers.App_Practice_Accounts.GetType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)

        For Each t As System.Reflection.FieldInfo In tListP
            eP = System.Enum.Parse(eP.GetType, t.Name, False)

            Me.AppPools.Add(eP, New ObservableCollection(Of BaseAbstract))


        Next

    End Sub

    ''' <summary>
    ''' Ticks are stored only while the data application has tick chains.
    ''' </summary>
    Private Sub SaveTicksToDataBase(ByVal e As IEnumerable(Of Quote))
        If Master.Applications.Data.HasTickChains Then

            Master.Applications.Data.AppendTicks(e)

        End If
    End Sub

End Class
End Namespace
