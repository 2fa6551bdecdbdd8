' Simulates order execution for practice accounts and persists the order and position pools.
' ProcessNonFolderPracticeOrdersInQue moves a queued practice order into the order-list pool.
' ProcessOrderExecutedOnPracticeAccount then handles an order in that pool: it expires or cancels
' it, rejects it, or fills it at the GetPrice price and adds to or reduces the matching
' AccountPosition entries. Practice-route saves flatten every per-account pool of a subtype into
' one store. Live-route saves of prepared orders and the order queue go through a de-duplicated
' queue drained by a two-second throttle. LoadData suspends order processing while stored elements
' are rebuilt and added to their pools.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Reactive.Linq
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Interfaces
Imports garleDor.Data.DataContainers

Namespace Core
Partial Public NotInheritable Class OrderApplication
    Inherits BaseApplication
    Implements IAddInOrderApplicationInterface

    ''' <summary>
    ''' Returns True when the counter positions together hold at least the ordered quantity. For
    ''' example, counters of 30 and 50 cover an order of 70 (80 ≥ 70) but not one of 100. No
    ''' positions, or an empty result, gives False.
    ''' </summary>
    Friend Function HasExistingCounterPosition(ByVal o As OrderBase) As Boolean
        Dim poss = GetCounterAccountPositions(o)
        If IsNothing(poss) Then Return False
        If poss.Count <= 0 Then Return False
        Dim TotalqtyFromCounter = CSng(poss.Sum(Function(x) CType(x, AccountPosition).qty))
        Dim ExistCnt = TotalqtyFromCounter >= o.orderedQuantity
        Return ExistCnt
    End Function
    ''' <summary>
    ''' Returns -1 when the price type is not limit, stop or market, or when the quote is not ready.
    ''' Otherwise the result is the long-side price (bp) or the short-side price (sp), depending on
    ''' IsSoldShort.
    ''' </summary>
    Friend Function GetPrice(ByVal o As OrderBase) As Single
        Dim p As Single = -1
        If (o.IsLimitPriceType OrElse o.IsStopPriceType) OrElse o.IsMarketPriceType Then
            Dim q = Master.DataManager.GetQuoteOrAdd(o.Quote)

            If Not q.IsDataReady Then Return -1
            Dim bp, sp As Single
            ' A limit order fills at its limit or at the better quote, whichever is better for it.
            ' A long entry with limit 10.05 and ask 10.10 gets min(10.10, 10.05) = 10.05. Exits
            ' reverse the comparison.
            If o.IsLimitPriceType Then
                If o.IsEnteringTrade Then
                    bp = Math.Min(q.ask, o.limitPrice)
                    sp = Math.Max(q.bid, o.limitPrice)
                Else
                    bp = Math.Max(q.bid, o.limitPrice)
                    sp = Math.Min(q.ask, o.limitPrice)
                End If
                p = If(o.IsSoldShort, sp, bp)
            ElseIf o.IsStopPriceType OrElse o.IsMarketPriceType Then

                ' A long entry buys at the ask and a long exit sells at the bid. The short side
                ' uses the opposite quote in each case.
                If o.IsEnteringTrade Then
                    bp = q.ask
                    sp = q.bid

                Else
                    bp = q.bid
                    sp = q.ask
                End If
            End If
            ' When the chosen side quote is zero or negative, the last trade price is used
            ' instead. For example, a market long entry with ask 0 fills at lastTrade.
            p = If(o.IsSoldShort, If(sp <= 0, q.lastTrade, sp), If(bp <= 0, q.lastTrade, bp))
        End If
        Return p
    End Function

    ''' <summary>
    ''' Positions with quantity at or below zero are marked first and removed in a single call
    ''' afterwards. The removal call only runs if at least one position was marked. The filtered
    ''' items are copied with ToList before marking, so marking does not change the sequence being
    ''' enumerated.
    ''' </summary>
    Friend Sub DeleteAccountPositionsWithZeroQuantity(ByVal AccountID As String)
        Dim p As Boolean = False
        Dim poss = Master.DataManager.PoolOfAccountPositions(AccountID)
        poss.Items.Where(Function(a) CType(a, AccountPosition).qty <= 0).ToList.ForEach(Sub(a)
                                                                                            a.MarkForRemoval()
                                                                                            p = True
                                                                                        End Sub)
        If p Then poss.RemoveAllByMarkedForRemoval()
        SavePracticeList(DataPoolManager.EnumServicesSubTypes.AccountPositions)
    End Sub

    ''' <summary>
    ''' Returns True only when the order was rejected for lack of shares or was executed. Every path
    ''' that leaves the order pending, expired or cancelled returns False.
    ''' </summary>
    Private Function ProcessOrderExecutedOnPracticeAccount(ByVal A As OrderList) As Boolean
        Dim result As Boolean = False
        If A.IsPracticeAccount Then
            ' An expired order gets a cancel request and is marked dirty. The class-level flag is
            ' raised so other code can see that a condition cancelled orders.
            If A.UseExpires AndAlso A.IsExpired(Master.GetCurrentTime()) Then
                With A
                    .RequestCancel()
                    .MarkIsDirty()
                End With
                HasCancelAllOrdersCancelledByConditions = True
                Return False
            End If
            If A.IsCancelled() Then

                ' A Cancel_Delete order is moved back to Cancel_Pending. Every cancelled order
                ' returns False here.
                If A.orderStatus = OrderBase.EnumOrderStatus.Cancel_Delete Then
                    A.orderStatus = OrderBase.EnumOrderStatus.Cancel_Pending
                    Return False
                Else
                    Return False
                End If
            End If

            If A.CanAttemptExecute Then
                ' An exit order with too little counter quantity is rejected. The rejection is
                ' written to the pooled OrderList found by ItemGUID, not through A. This path
                ' returns before the intraday update at the end of the method.
                If Not A.IsEnteringTrade AndAlso Not HasExistingCounterPosition(A) Then
                    With CType(Master.DataManager.PoolsByAccount(DataPoolManager.EnumServicesSubTypes.OrderList, A.accountID).GetByItemGUID(A.ItemGUID), OrderList)
                        .orderStatus = OrderBase.EnumOrderStatus.Rejected
                        .orderPlacedTime = Master.GetCurrentTimeOnMyComputer()
                        .orderExecutedTime = Master.GetCurrentTimeOnMyComputer()
                        .Message = "No matching shares to process order."
                    End With
                    SavePracticeList(DataPoolManager.EnumServicesSubTypes.OrderList)
                    Try
                        ProcessOrderResponseWithOriginalOrder(A, A.ConvertToOrder())

                    Catch ex As Exception

                    End Try
                    Return True
                End If


                ' The fill needs both the price condition and, when limit-book behavior is on, the
                ' queue-size check in IsBidAskSizeReferencePriceMet.
                If PriceMeetsCondition(A) AndAlso IsBidAskSizeReferencePriceMet(A) Then

                    Dim AcctChg As AccountPosition = A.ConvertToAccountPosition()
                    Dim exePrice As Single = GetPrice(A)
                    ' fac ends at 1 for a short entry or a long exit, and at -1 for a long entry
                    ' or a short exit. A long exit goes -1 × -1 = 1, so the last
                    ' CreditDebutAccount argument is True.
                    Dim fac = If(A.IsSoldShort, 1, -1)
                    If Not A.IsEnteringTrade Then fac *= -1
                    Try
                        ' A practice fill is always complete: filledQuantity is set to
                        ' orderedQuantity, and the placed and executed times are set to the same
                        ' moment.
                        With A
                            .orderExecutedTime = Master.GetCurrentTimeOnMyComputer()
                            .orderPlacedTime = Master.GetCurrentTimeOnMyComputer()
                            .executedPrice = exePrice
                            .filledQuantity = .orderedQuantity
                            .orderStatus = OrderBase.EnumOrderStatus.Executed
                        End With


                        ' The response and event calls each run in their own Try block. If one
                        ' fails, the account credit and position update below still run.
                        Try
                            ProcessOrderResponseWithOriginalOrder(A, A.ConvertToOrder())
                        Catch

                        End Try

                        Try
                            RaiseEvent OnOrderExecuted(A)
                        Catch

                        End Try
                        result = True

                        If Master.CanSavePracticeData() Then
                            SavePracticeList(DataPoolManager.EnumServicesSubTypes.OrderList)
                            Master.Applications.Config.Practice_Account.CreditDebutAccount(exePrice, A.orderedQuantity, True, A.Quote.IsOption, fac = 1)
                            Master.Applications.Config.Practice_Account.Save()
                        End If
                        AcctChg.SetLongShort(A.IsSoldShort)

                        ' Entry cost basis and market value are price × quantity. For example, 100
                        ' at 12.50 gives 1250 for both.
                        If A.IsEnteringTrade Then
                            With AcctChg
                                .PricePaid = exePrice
                                .costBasis = exePrice * A.orderedQuantity
                                .marketValue = exePrice * A.orderedQuantity
                            End With
                            Dim q As AccountPosition
                            Try
                                ' The first position that the Quote comparison selects in this
                                ' account's pool receives the change through Append. When the
                                ' lookup finds nothing, or throws, q stays Nothing and AcctChg is
                                ' added as a new position.
                                q = Master.DataManager.PoolsByAccount(DataPoolManager.EnumServicesSubTypes.AccountPositions, AcctChg.accountID).Items.FirstOrDefault(Function(b)
                                                                                                                                                                       Return CType(b, AccountPosition).Quote.CompareTo(AcctChg.Quote)
                                                                                                                                                                   End Function)
                            Catch ex As Exception

                            End Try
                            If IsNothing(q) Then
                                Me.AddToPool(AcctChg, DataPoolManager.EnumServicesSubTypes.AccountPositions)
                            Else
                                q.Append(AcctChg)

                            End If
                        Else
                            'we only need to update our account instance
                            Dim Counter = GetCounterAccountPositions(A)
                            ' The exit quantity is taken from the counter positions in the order
                            ' they are returned. Counters of 30 and 50 against an exit of 70 leave
                            ' 0 and 10, and the loop stops once qty reaches 0.
                            Dim qty As Single = A.orderedQuantity
                            Try
                                For Each c As AccountPosition In Counter
                                    If c.qty < qty Then
                                        qty -= c.qty
                                        c.qty = 0
                                    ElseIf c.qty = qty Then
                                        c.qty = 0
                                        qty = 0
                                    ElseIf c.qty > qty Then
                                        c.qty = c.qty - qty
                                        qty = 0
                                    End If
                                    ' The result is copied onto the pooled instance found by
                                    ' ItemGUID. Its cost basis is recomputed as PricePaid × the
                                    ' remaining quantity, so 10 left at 12.50 gives 125.
                                    With CType(Master.DataManager.PoolOfAccountPositions(A.accountID).GetByItemGUID(c.ItemGUID), AccountPosition)
                                        .qty = c.qty
                                        .costBasis = c.PricePaid * c.qty()
                                        .PricePaid = c.PricePaid
                                    End With
                                    If qty = 0 Then Exit For
                                Next
                            Catch ex As Exception

                            End Try
                            ' Positions that the loop emptied are dropped, and the pool then
                            ' announces the end of its update.
                            DeleteAccountPositionsWithZeroQuantity(A.accountID)
                            Master.DataManager.PoolOfAccountPositions(A.accountID).NotifyEndUpdate()
                        End If

                    Catch

                    End Try
                End If
            End If
        End If
        ' The intraday update is requested only after an execution, because the rejection path
        ' returned earlier.
        If result Then
            RequestIntradayUpdate(A.accountID)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns True when limit-book behavior is off or the order is not a limit order. A limit
    ''' order that is not Pending, or whose quote is missing or not ready, gives False.
    ''' </summary>
    Private Function IsBidAskSizeReferencePriceMet(ByVal A As OrderList) As Boolean
        If Not Master.Applications.Config.Practice_Account.Use_Limit_Book_Behavior Then Return True
        If CType(A, OrderBase).IsLimitPriceType Then
            If CType(A, OrderBase).orderStatus = OrderBase.EnumOrderStatus.Pending Then
                Dim lastQuote = Master.Applications.Data.Quote(A.Quote.symbol)
                If lastQuote IsNot Nothing AndAlso lastQuote.IsDataReady Then
                    ' Orders that sell, meaning short entries and long exits, track the ask size.
                    ' Orders that buy track the bid size.
                    Dim curVol As Long = If((A.IsSoldShort AndAlso A.IsEnteringTrade) OrElse (Not A.IsSoldShort AndAlso A.IsExitingTrade), lastQuote.askSize, lastQuote.bidSize)
                    ' Comparing a number with Nothing tests it against zero. A last size of 0 is
                    ' treated as unset and seeded with the current size.
                    If CType(A, OrderList).BidAskSizeReferenceLast = Nothing Then
                        CType(A, OrderList).BidAskSizeReferenceLast = curVol
                    End If
                    ' The reference starts at 1. After that it grows only by increases in the
                    ' displayed size, capped at the current size. For example, reference 1, last
                    ' 200 and current 250 give min(1 + 50, 250) = 51.
                    If CType(A, OrderList).BidAskSizeReference = Nothing Then
                        CType(A, OrderList).BidAskSizeReference = 1
                    Else
                        If CType(A, OrderList).BidAskSizeReferenceLast < curVol Then
                            CType(A, OrderList).BidAskSizeReference = Math.Min(CType(A, OrderList).BidAskSizeReference + curVol - CType(A, OrderList).BidAskSizeReferenceLast, curVol)
                        End If
                    End If
                    CType(A, OrderList).BidAskSizeReferenceLast = curVol
                    Dim w1 As Boolean
                    ' w1 is True when the limit lies strictly within one tick of the quote side
                    ' the order rests on.
                    If A.IsSoldShort AndAlso A.IsEnteringTrade OrElse Not A.IsSoldShort AndAlso A.IsExitingTrade Then
                        w1 = A.limitPrice + lastQuote.MinTick > lastQuote.ask AndAlso A.limitPrice - lastQuote.MinTick < lastQuote.ask
                    Else
                        w1 = A.limitPrice + lastQuote.MinTick > lastQuote.bid AndAlso A.limitPrice - lastQuote.MinTick < lastQuote.bid
                    End If
                    ' A limit within one tick of its side fills only once the reference has
                    ' reached the displayed size. With 51 against 250 it waits. A limit outside
                    ' that band returns True and leaves the price test to PriceMeetsCondition.
                    Return If(CType(A, OrderList).BidAskSizeReference >= curVol AndAlso w1, True, Not w1)
                End If
                Return False
            End If
        Else
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' A folder holding exactly one order has a copy of that order queued on its own, and its
    ''' children are then cleared. A folder left with no children is marked Executed. A folder with
    ''' several children is left as it is.
    ''' </summary>
    Public Sub ProcessSpecialTaskPriorToSendingToMarket(o As Order) Implements IAddInOrderApplicationInterface.ProcessSpecialTaskPriorToSendingToMarket
        If o.IsFolder Then
            If Not o.HasOrders Then
            ElseIf o.Orders.Count = 1 Then
                'garleDor Rule 7.4 (Decoupling Discrete Orders):
                'If a discreet order is in a folder, it will be decoupled out on activation into a single standalone order and sent to market without the folder.
                AddToQue(o.Orders(0).Copy)
                o.Orders.Clear()
            Else
                'this should never happen
            End If
            If Not o.HasOrders Then o.orderStatus = OrderBase.EnumOrderStatus.Executed
        End If
    End Sub

    ''' <summary>
    ''' Null orders, folders and orders with children are skipped. A cancelled order is only marked
    ''' for removal. All exceptions are swallowed.
    ''' </summary>
    Public Sub ProcessNonFolderPracticeOrdersInQue(o As Order) Implements IAddInOrderApplicationInterface.ProcessNonFolderPracticeOrdersInQue
        Try
            If o Is Nothing OrElse o.IsFolder OrElse o.HasOrders Then Exit Sub
            If o.IsCancelled Then
                o.MarkForRemoval()
                Exit Sub
            End If
            If o.IsPracticeAccount Then
                If ValidateCondition(o) Then
                    ' Advanced option types are changed into market orders in place and stay in
                    ' the queue on this call. Only other order types move on to the order list.
                    If o.IsAdvancedOptionOrdertype Then
                        With o
                            'advance options are not supported during practice mode.
                            .ConvertToMarketOrder()
                            .orderType = OrderBase.EnumOrderType.Market
                            .groupOrderType = OrderBaseSupersub.EnumGroupOrderType.Market
                            .SyncPriceType()
                        End With
                    Else
                        ProcessSpecialTaskPriorToSendingToMarket(o)
                        o.DropAllConditions()
                        ' The queued order is wrapped as an OrderList with its conditions dropped.
                        ' An unset orderId gets the next practice ID, and an unset clientOrderId
                        ' copies orderId. The queue entry is then marked for removal and the
                        ' listed order is pooled and answered.
                        Dim listedOrder = New OrderList(o)
                        If listedOrder.orderId = Nothing Then listedOrder.orderId = GetNextPracticeOrderID()
                        If listedOrder.clientOrderId = Nothing Then listedOrder.clientOrderId = listedOrder.orderId
                        o.MarkForRemoval()
                        AddToPool(listedOrder, DataPoolManager.EnumServicesSubTypes.OrderList)
                        ProcessOrderResponse(listedOrder, o, Nothing)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SaveAllData() Implements IAddInOrderApplicationInterface.SaveAllData
        SavePracticeList_ReRoute(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Prepared_Orders)
        SavePracticeList_ReRoute(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList)
        SavePracticeList_ReRoute(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que)
        SavePracticeList_ReRoute(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.AccountPositions)
    End Sub

    Public Sub SavePracticeList(t As DataPoolManager.EnumServicesSubTypes) Implements IAddInOrderApplicationInterface.SavePracticeList
    End Sub

    ''' <summary>
    ''' Runs only on the Practice route. It maps the subtype to a store, gathers items from every
    ''' account pool of that subtype into one list and saves them. Failures are swallowed.
    ''' </summary>
    Public Sub SavePracticeList_ReRoute(t As DataPoolManager.EnumServicesSubTypes) Implements IAddInOrderApplicationInterface.SavePracticeList_ReRoute
        If Master.DataSourceRoute <> AddInDataApplication.EnumDataSourceRoute.Practice Then Exit Sub
        Dim d As IOApplication.EnumDataStore
        Select Case t
            Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Prepared_Orders
                d = IOApplication.EnumDataStore.Prepared_ORders
            Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList
                d = IOApplication.EnumDataStore.PracticeAccount_OrderList
            Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que
                d = IOApplication.EnumDataStore.OrderQue
            Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.AccountPositions
                d = IOApplication.EnumDataStore.PracticeAccount_Positions
            Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que_Cancel
            Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderListRequest
                Exit Select
        End Select
        Try
            Dim notSaved As New List(Of BaseAbstract)
            Master.DataManager(t).ToList.ForEach(Sub(a)
                                                     notSaved.AddRange(a.Value.Items)
                                                 End Sub)
            Save(notSaved, d)
        Catch ex As Exception
        End Try

    End Sub
    Public Sub SavePreparedOrders() Implements IAddInOrderApplicationInterface.SavePreparedOrders
        SavePreparedData(DataPoolManager.EnumServicesSubTypes.Prepared_Orders)
    End Sub
    Public Sub SaveOrderQue() Implements IAddInOrderApplicationInterface.SaveOrderQue
        SavePreparedData(DataPoolManager.EnumServicesSubTypes.Order_Que)
    End Sub
    ''' <summary>
    ''' Runs only on the Live route. Each subtype is queued once, however many times a save is
    ''' requested. Reading FIleToSave before raising the event makes sure the throttled subscription
    ''' exists when the first event fires.
    ''' </summary>
    Sub SavePreparedData(t As DataPoolManager.EnumServicesSubTypes)
        If Master.DataSourceContext.Route = AddInDataApplication.EnumDataSourceRoute.Live Then
            Dim k As Integer = t
            If Not FIleToSave.Contains(k) Then FIleToSave.Enqueue(k)
            RaiseEvent On__Internal_Only_FileSave(Me, New EventArgs)
        End If
    End Sub
    ''' <summary>
    ''' Only prepared orders and the order queue map to a store here. Any other subtype is ignored.
    ''' </summary>
    Private Sub OnSaveDataProcess(t As DataPoolManager.EnumServicesSubTypes)
        Select Case t
            Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Prepared_Orders
                _SavePreparedData(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Prepared_Orders, IOApplication.EnumDataStore.Prepared_ORders)
            Case Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que
                _SavePreparedData(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que, IOApplication.EnumDataStore.OrderQue)
            Case Else
                Exit Sub
        End Select
    End Sub
    ''' <summary>
    ''' Holds subtype values, as integers, that are waiting to be saved. The queue is created on
    ''' first access.
    ''' </summary>
    Private WithEvents _FIleToSave As ConcurrentQueue(Of Integer)
    Private ReadOnly Property FIleToSave As ConcurrentQueue(Of Integer)
        Get
            If _FIleToSave Is Nothing Then
                _FIleToSave = New ConcurrentQueue(Of Integer)
                ' A burst of save events inside two seconds turns into a single
                ' ProcessFileSaveQueue call, made two seconds after the last event.
                FileSaveProcess = Observable.FromEventPattern(Me, "On__Internal_Only_FileSave").Throttle(TimeSpan.FromSeconds(2)).Subscribe(AddressOf ProcessFileSaveQueue)
            End If
            Return _FIleToSave
        End Get
    End Property

    ''' <summary>
    ''' Items from every account pool of the subtype are flattened into one list and written to the
    ''' given store.
    ''' </summary>
    Sub _SavePreparedData(t As DataPoolManager.EnumServicesSubTypes, d As IOApplication.EnumDataStore)
        Dim ary As New List(Of BaseAbstract)
        Master.DataManager(t).ToList.ForEach(Sub(a)
                                                 ary.AddRange(a.Value.Items)
                                             End Sub)
        Save(ary, d)
    End Sub
    ''' <summary>
    ''' The order queue, order list, positions and prepared orders are loaded in that order, each by
    ''' a separate LoadData call.
    ''' </summary>
    Private Sub LoadAllData()
        LoadData(IOApplication.EnumDataStore.OrderQue)
        LoadData(IOApplication.EnumDataStore.PracticeAccount_OrderList)
        LoadData(IOApplication.EnumDataStore.PracticeAccount_Positions)
        LoadData(IOApplication.EnumDataStore.Prepared_ORders)
    End Sub
    ''' <summary>
    ''' Order processing is suspended while stored items are rebuilt, and is resumed even when
    ''' loading throws, because the Catch swallows the error.
    ''' </summary>
    Private Sub LoadData(d As IOApplication.EnumDataStore)
        SuspendOrderProcessing()
        Try
            Dim root = Load(d), Li As BaseAbstract = Nothing, pt As DataPoolManager.EnumServicesSubTypes
            If Not root Is Nothing Then
                ' Each child element of the store's root becomes a new item of the store's type.
                ' The item loads itself from the element and is added to the pool for that
                ' subtype.
                For Each ch In root.Root.Elements()
                    Select Case d
                        Case IOApplication.EnumDataStore.Prepared_ORders
                            Li = New Order
                            pt = Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Prepared_Orders
                        Case IOApplication.EnumDataStore.OrderQue
                            Li = New Order
                            pt = Data.DataContainers.DataPoolManager.EnumServicesSubTypes.Order_Que
                        Case IOApplication.EnumDataStore.PracticeAccount_OrderList
                            Li = New OrderList
                            pt = Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList
                        Case IOApplication.EnumDataStore.PracticeAccount_Positions
                            Li = New AccountPosition
                            pt = Data.DataContainers.DataPoolManager.EnumServicesSubTypes.AccountPositions
                    End Select
                    CType(Li, SuperSubBaseAbstract).Load(ch)
                    AddToPool(Li, pt)

                Next
            End If
        Catch

        End Try
        ResumeOrderProcessing()
    End Sub

    Private Sub AddToPool(ByVal A As AccountPosition)
        AddToPool(A, Data.DataContainers.DataPoolManager.EnumServicesSubTypes.AccountPositions)
    End Sub

    Private Sub AddToPool(ByVal A As OrderList)
        AddToPool(A, Data.DataContainers.DataPoolManager.EnumServicesSubTypes.OrderList)
    End Sub

    ''' <summary>
    ''' A quote-convertible item first registers its quote if that quote is new. Orders drop
    ''' disabled strategies before pooling. Items whose GUID already exists in the account pool are
    ''' not added again, and only newly added practice items trigger SavePracticeList.
    ''' </summary>
    Private Sub AddToPool(A As BaseAbstract, B As DataPoolManager.EnumServicesSubTypes)
        Master.Applications.Monitor.StartBenchmarkSimple("Add To Queue")
        If TypeOf (A) Is Interfaces.IConvertToQuote Then Master.DataManager.PoolOfQuotes.AddIfNotExist(CType(A, Interfaces.IConvertToQuote).ConvertToQuote)

        If TypeOf (A) Is Order Then CType(A, Order).DropDisabledStrategies()
        Dim added As Boolean = Master.DataManager.PoolsByAccount(B, CType(A, AccountBase).accountID).AddIfNotExistByGUID(A)
        If added Then
            If CType(A, AccountBase).IsPracticeAccount Then SavePracticeList(B)
        End If
        Master.Applications.Monitor.StopBenchmark("Add To Queue")
    End Sub
End Class
End Namespace
