Namespace Abstracts

    ''' <summary>
    ''' An order as the trading desk manages it: a tree of legs (Orders) under a root, the
    ''' conditions that trigger or cancel it, its execution history and what the broker last
    ''' reported for it (Response*), the robot or strategy that owns it and the values its add-ins
    ''' keep (Session).
    ''' </summary>
    <Serializable()> Public Class Order
        Inherits ActiveOrderBase
        Implements Interfaces.ICanRequirePermission, Interfaces.ISupportExtendedVoiceMessage

        Public Property Orders As New List(Of Order)
        Public Property Conditions As New ObjectModel.ObservableCollection(Of MarketCondition)
        Public Property CancelConditions As New ObjectModel.ObservableCollection(Of MarketCondition)
        Public Property PriceConditions As New ObjectModel.ObservableCollection(Of MarketCondition)
        Public Property SymbolSelector As SymbolSelectorSetting

        ''' <summary>Raised with the new quote when the order's quote is set.</summary>
        <NonSerialized()> Public Event OnQuoteChange(sender As Quote)

        <Xml.Serialization.XmlIgnore()> Public Overrides Property Quote As Quote
            Get
                Return MyBase.Quote
            End Get
            Set(value As Quote)
                MyBase.Quote = value
                RaiseEvent OnQuoteChange(value)
            End Set
        End Property

        <NonSerialized()> Private _Session As New Collections.Session
        Public ReadOnly Property Session As Collections.Session
            Get
                If _Session Is Nothing Then _Session = New Collections.Session
                Return _Session
            End Get
        End Property

        Public Property IsFolder As Boolean
        Public Property PermissionRequestType As Security.PermissionRequest.EnumRequestType Implements Interfaces.ICanRequirePermission.PermissionRequestType
        Public Property PermissionState As Security.PermissionRequest.EnumPermissionState Implements Interfaces.ICanRequirePermission.PermissionState
        Public Property AlertSourceID As String Implements Interfaces.ICanRequirePermission.AlertSourceID
        Public Property AlertTitle As String Implements Interfaces.ICanRequirePermission.AlertTitle
        Public Property AlertTarget As AlertItem.EnumAlertTarget
        Public Property AlertSound As AlertItem.EnumSounds
        ''' <summary>The quantity the entry was placed with (exit legs size from it).</summary>
        Public Property EntryQuantity As Decimal
        Public Property groupOrderId As String
        ''' <summary>Some orders of the group were processed, not all.</summary>
        Public Property GroupPartiallyProcessed As Boolean
        ''' <summary>The leg's price as first set, before it followed the market.</summary>
        Public Property OriginalLegPrice As Decimal
        ''' <summary>Which quote price a price condition of this order follows.</summary>
        Public Property conditionFollowPrice As EnumConditionFollowPrice
        ''' <summary>A command of a strategy utility (cancel orders ...) that the order carries instead of being placed.</summary>
        Public Property Specialized_Order_Command As Addin.StrategyUtilityOutputItem

        ''' <summary>The order's ItemGUID.</summary>
        Public ReadOnly Property Guid As String
            Get
                Return ItemGUID
            End Get
        End Property

        ''' <summary>Whether the leg's price follows another leg's (None/NotSet: it doesn't).</summary>
        Public Property RelativePriceLegType As EnumRelativePriceLegType
        Public Property ProcessAfter As DateTime?
        Public Property TimeStamped As DateTime

        Public Property TotalFilledOutstanding As Decimal

        ''' <summary>The bracket's profit target (its preview lists it): the price its first Target leg was set at (else its limit), or 0 without one.</summary>
        Public ReadOnly Property TargetPrice As Decimal
            Get
                Return PointPrice(EnumOrderPointType.Target)
            End Get
        End Property

        ''' <summary>The bracket's stop loss (its preview lists it): the price its first StopLoss leg (the tower's Stop) was set at (else its stop), or 0 without one.</summary>
        Public ReadOnly Property StopLossPrice As Decimal
            Get
                Return PointPrice(EnumOrderPointType.StopLoss)
            End Get
        End Property

        ''' <summary>The price the first leg marked e, at any depth, was set at, else its limit (a target) or stop price; 0 without one.</summary>
        Private Function PointPrice(e As EnumOrderPointType) As Decimal
            For Each o In Orders
                If o.OrderPointType = e Then Return If(o.OriginalLegPrice <> 0, o.OriginalLegPrice, If(e = EnumOrderPointType.Target, o.limitPrice, o.stopPrice))
                Dim p = o.PointPrice(e)
                If p <> 0 Then Return p
            Next
            Return 0D
        End Function

        ''' <summary>The quantity this order holds in house: what its fills left open (TotalFilledOutstanding).</summary>
        Public ReadOnly Property PositionInHouse As Decimal
            Get
                Return TotalFilledOutstanding
            End Get
        End Property

        ''' <summary>Whether the order may go out beside its siblings, without waiting for the group.</summary>
        Public Property IsContingentParallel As Boolean

        ''' <summary>The accounts of a grouped order: it is placed once per account.</summary>
        Public Property Accounts As New List(Of Account)

        Public Function IsGroupedAccount() As Boolean
            Return Accounts IsNot Nothing AndAlso Accounts.Count > 0
        End Function

        ''' <summary>Places the order for the selected account (its number and broker) and takes its accounts: a group's accounts, none for a single account.</summary>
        Public Sub LoadAccounts(e As AccountSuperBase)
            Accounts.Clear()
            If e IsNot Nothing Then accountID = e.accountID : BrokerID = e.BrokerID
            If TypeOf e Is AccountGroup Then Accounts.AddRange(CType(e, AccountGroup).Accounts)
        End Sub

        ''' <summary>An order already in the broker's own form, sent as it is.</summary>
        Public Property RawOrder As Object

        Public Function HasRawOrder() As Boolean
            Return RawOrder IsNot Nothing
        End Function

        Private _AssociatedOrderNumberList As New List(Of String)

        Public Sub New()
        End Sub

        Public Sub New(symbol As String)
            Me.symbol = symbol
        End Sub

        ''' <summary>A copy of order o (as an add-in hands it over).</summary>
        Public Sub New(o As Order)
            If o Is Nothing Then Exit Sub
            CopyFrom(o)
            Quote = o.Quote
        End Sub

        Public Property IgnoreAssociatedOrderNumber As Boolean

        ''' <summary>
        ''' Saved with its quote, legs, conditions, accounts and history, so that a copy (Copy,
        ''' CopyFrom) or an order taken over from a form (Load(form.Order.Save)) is the whole order.
        ''' </summary>
        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            If Quote IsNot Nothing Then SaveToByKey(x, "Quote", Quote.Save)
            x.Add(SaveItems("Orders", Orders), SaveItems("Conditions", Conditions), SaveItems("CancelConditions", CancelConditions),
                  SaveItems("PriceConditions", PriceConditions), SaveItems("Accounts", Accounts), SaveItems("OrderHistory", OrderHistory))
            Return x
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            Dim q = GetLoadByKey(e, "Quote")
            If q IsNot Nothing Then Quote = New Quote(q)
            If e.Element("Orders") IsNot Nothing Then Orders = e.Element("Orders").Elements.Select(Function(i) Loaded(New Order, i)).ToList
            If e.Element("Conditions") IsNot Nothing Then Conditions = New ObjectModel.ObservableCollection(Of MarketCondition)(e.Element("Conditions").Elements.Select(Function(i) New MarketCondition(i)))
            If e.Element("CancelConditions") IsNot Nothing Then CancelConditions = New ObjectModel.ObservableCollection(Of MarketCondition)(e.Element("CancelConditions").Elements.Select(Function(i) New MarketCondition(i)))
            If e.Element("PriceConditions") IsNot Nothing Then PriceConditions = New ObjectModel.ObservableCollection(Of MarketCondition)(e.Element("PriceConditions").Elements.Select(Function(i) New MarketCondition(i)))
            If e.Element("Accounts") IsNot Nothing Then Accounts = e.Element("Accounts").Elements.Select(Function(i) Loaded(New Account, i)).ToList
            If e.Element("OrderHistory") IsNot Nothing Then OrderHistory = e.Element("OrderHistory").Elements.Select(Function(i) Loaded(New OrderHistoryReference, i)).ToList
        End Sub

        Public Function HasOrders() As Boolean
            Return Orders IsNot Nothing AndAlso Orders.Count > 0
        End Function

        ''' <summary>Whether a leg (at any depth) is still neither filled nor cancelled.</summary>
        Public Function HasUnFilledOrders() As Boolean
            Return Orders.Any(Function(o) Not (o.IsCompletelyFilled OrElse o.IsCancelled OrElse o.IsRejected) OrElse o.HasUnFilledOrders)
        End Function

        ''' <summary>Replaces the folder legs by the legs they hold.</summary>
        Public Sub UnpackInnerFolderOrders()
            Dim r As New List(Of Order)
            For Each o In Orders
                If o.IsFolder Then
                    o.UnpackInnerFolderOrders()
                    r.AddRange(o.Orders)
                Else
                    r.Add(o)
                End If
            Next
            Orders = r
        End Sub

        ''' <summary>A folder holding this order's legs, so they become the next candidates once this order has gone out.</summary>
        Public Function PackageChildOrdersIntoOrderFolder() As Order
            Dim f As New Order With {.IsFolder = True, .ParentGUID = ParentGUID, .RootOrderGUID = RootOrderGUID, .accountID = accountID, .Quote = Quote}
            f.Orders.AddRange(Orders)
            Return f
        End Function

        ''' <summary>Drops the legs this order still holds (a cancelled order sends none of them).</summary>
        Public Sub DropAllOrdersInStrategy()
            Orders.Clear()
        End Sub

        Public Sub SyncTerms()
            For Each o In Orders
                o.orderTerm = orderTerm
                o.SyncTerms()
            Next
        End Sub

        Public Sub SyncRouting()
            For Each o In Orders
                o.RoutingDestination = RoutingDestination
                o.SyncRouting()
            Next
        End Sub

        ''' <summary>Gives every leg this order's account, broker, root and robot (a robot hears of its legs' fills).</summary>
        Public Sub SyncIDInfo()
            For Each o In Orders
                o.accountID = accountID
                o.BrokerID = BrokerID
                o.RobotGUID = RobotGUID
                o.RootOrderGUID = If(String.IsNullOrEmpty(RootOrderGUID), ItemGUID, RootOrderGUID)
                o.SyncIDInfo()
            Next
        End Sub

        ''' <summary>Gives this order the account, broker and root of order e, and passes them to its legs (a close order stays linked to e's pair).</summary>
        Public Sub SyncIDInfo(e As Order)
            If e Is Nothing Then Exit Sub
            accountID = e.accountID
            BrokerID = e.BrokerID
            RootOrderGUID = If(String.IsNullOrEmpty(e.RootOrderGUID), e.ItemGUID, e.RootOrderGUID)
            SyncIDInfo()
        End Sub

        ''' <summary>
        ''' Aligns the legs beside entry order e with it (account, broker, routing, term, the
        ''' entry's quantity), leaving each leg's side and prices as they are.
        ''' </summary>
        Public Sub SyncSiblingOrdersToEntryOrder(e As Order)
            If e Is Nothing Then Exit Sub
            EntryQuantity = e.orderedQuantity
            For Each o In Orders
                If o Is e Then Continue For
                o.accountID = e.accountID
                o.BrokerID = e.BrokerID
                o.RoutingDestination = e.RoutingDestination
                o.orderTerm = e.orderTerm
                o.EntryQuantity = e.orderedQuantity
                o.SyncSiblingOrdersToEntryOrder(e)
            Next
        End Sub

        Public Sub SyncOrderedQuantity()
            For Each o In Orders
                o.orderedQuantity = orderedQuantity
                o.SyncOrderedQuantity()
            Next
        End Sub

        ''' <summary>Forgets the broker's numbers of this order and of its legs, so it can be placed anew.</summary>
        Public Sub ResetAllIDs()
            orderId = Nothing
            clientOrderId = Nothing
            For Each o In Orders
                o.ResetAllIDs()
            Next
        End Sub

        Public Sub RemoveAllMarkedForRemoval()
            Orders.RemoveAll(Function(o) o.MarkedForRemoval)
            For Each o In Orders
                o.RemoveAllMarkedForRemoval()
            Next
        End Sub

        ''' <summary>The leg of this tree (at any depth) named by e.RelativeGUID, or Nothing.</summary>
        Public Function GetRelativeOrder(e As OrderProxy) As Order
            If e Is Nothing Then Return Nothing
            For Each o In Orders
                If CommonShared.StringEquals(o.ItemGUID, e.RelativeGUID) Then Return o
                Dim f = o.GetRelativeOrder(e)
                If f IsNot Nothing Then Return f
            Next
            Return Nothing
        End Function

        ''' <summary>The filled leg a linked leg o follows: the history entry of its parent leg, or Nothing while that has not gone out.</summary>
        Public Function GetRelativeOrder(o As OrderBase) As Order
            If o Is Nothing OrElse String.IsNullOrEmpty(o.ParentGUID) Then Return Nothing
            Return GetHistoricalOrderByOrderGUID(o.ParentGUID)
        End Function

        ''' <summary>
        ''' Takes what the broker reported for leg OriginalOrder: the fill (price, time, side, short
        ''' sale, cancel) as this order's Response*, the status as LastAssociatedOrderStatus, and the
        ''' status, fill and order number on the leg's history entry.
        ''' </summary>
        Public Sub AttachOrderResponseInfo(r As OrderList, OriginalOrder As OrderBase)
            If r Is Nothing Then Exit Sub
            If r.filledQuantity > 0 OrElse r.IsCancelled Then
                ResponseExecutedPrice = r.executedPrice
                ResponseExecutedTime = r.orderExecutedTime
                ResponseOrderAction = r.orderAction
                ResponseWasCancelled = r.IsCancelled
                ResponseWasSoldSHort = r.IsSoldShort
            End If
            LastAssociatedOrderStatus = r.orderStatus
            Dim h As OrderHistoryReference = GetHistoricalOrderByOrderID(r.orderId)
            If h Is Nothing AndAlso OriginalOrder IsNot Nothing Then h = GetHistoricalOrderByOrderGUID(OriginalOrder.ItemGUID)
            If h IsNot Nothing Then
                h.orderId = r.orderId
                h.orderStatus = r.orderStatus
                h.filledQuantity = r.filledQuantity
                h.executedPrice = r.executedPrice
                h.orderExecutedTime = r.orderExecutedTime
            End If
        End Sub

        Public Sub AddOrderHistory(o As OrderBase)
            If o IsNot Nothing Then OrderHistory.Add(New OrderHistoryReference(o))
        End Sub

        Public Function GetHistoricalOrderByOrderID(orderId As String) As OrderHistoryReference
            Return OrderHistory.LastOrDefault(Function(h) CommonShared.StringEquals(h.orderId, orderId))
        End Function

        Public Function GetHistoricalOrderByOrderGUID(GUID As String) As OrderHistoryReference
            Return OrderHistory.LastOrDefault(Function(h) CommonShared.StringEquals(h.ItemGUID, GUID))
        End Function

        ''' <summary>Adds a leg under this order, linked to it and to its root.</summary>
        Public Sub Add(e As Order)
            If e Is Nothing Then Exit Sub
            e.ParentGUID = ItemGUID
            e.RootOrderGUID = If(String.IsNullOrEmpty(RootOrderGUID), ItemGUID, RootOrderGUID)
            e.IsLinked = True
            Orders.Add(e)
        End Sub

        Public Function HasLegConditions() As Boolean
            Return Conditions IsNot Nothing AndAlso Conditions.Any
        End Function

        Public Function HasCancelConditions() As Boolean
            Return CancelConditions IsNot Nothing AndAlso CancelConditions.Any
        End Function

        Public Function HasPriceConditions() As Boolean
            Return PriceConditions IsNot Nothing AndAlso PriceConditions.Any
        End Function

        ''' <summary>Whether a condition (of the order or of one of its legs: its own, or a price condition such as a special stop's trigger) or a custom trigger must hold before it is placed.</summary>
        Public Function HasAnyRealConditions() As Boolean
            Return (Conditions IsNot Nothing AndAlso Conditions.Any) OrElse HasRealConditions(MarketCondition.EnumGroupType.B_PriceConditions) OrElse CustomTrigger IsNot Nothing OrElse Orders.Any(Function(o) o.HasAnyRealConditions)
        End Function

        ''' <summary>The conditions of a group: A the leg's own conditions, B its price conditions, C its cancel conditions.</summary>
        Public Function GetConditions(type As MarketCondition.EnumGroupType) As List(Of MarketCondition)
            Select Case type
                Case MarketCondition.EnumGroupType.B_PriceConditions : Return PriceConditions.ToList
                Case MarketCondition.EnumGroupType.C_CancelConditions : Return CancelConditions.ToList
                Case Else : Return Conditions.ToList
            End Select
        End Function

        ''' <summary>Whether an enabled condition of the group tests something.</summary>
        Public Function HasRealConditions(type As MarketCondition.EnumGroupType) As Boolean
            Return GetConditions(type).Any(Function(c) c IsNot Nothing AndAlso c.IsEnabled AndAlso c.HasRealConditions)
        End Function

        Public Function HasRealLegConditions() As Boolean
            Return HasRealConditions(MarketCondition.EnumGroupType.A_PriceConditions)
        End Function

        Public Function HasRealCancelConditions() As Boolean
            Return HasRealConditions(MarketCondition.EnumGroupType.C_CancelConditions)
        End Function

        ''' <summary>Whether an enabled leg condition is joined by Or.</summary>
        Public Function HasLegConditionsWithOrOperator() As Boolean
            Return Conditions.Any(Function(c) c IsNot Nothing AndAlso c.IsEnabled AndAlso MarketCondition.IsORType(c.BooleanOperator))
        End Function

        Public Function IsRootOrder() As Boolean
            Return String.IsNullOrEmpty(ParentGUID)
        End Function

        Public Function HasParent() As Boolean
            Return Not IsRootOrder()
        End Function

        Public Function ParentIsRoot() As Boolean
            Return HasParent() AndAlso CommonShared.StringEquals(ParentGUID, RootOrderGUID)
        End Function

        ''' <summary>Prices a linked leg from the fill of its relative leg: the executed price plus the legs' original difference (101 and 5 give 106).</summary>
        Public Sub ApplyLinkOffset(ExecutedPrice As Decimal, Offset As Decimal)
            If IsLimitPriceType() Then limitPrice = ExecutedPrice + Offset
            If IsStopPriceType() Then stopPrice = ExecutedPrice + Offset
        End Sub

        Public Function OrderHistoryAnyExist() As Boolean
            Return OrderHistory.Any
        End Function

        ''' <summary>A folder holds its legs: an order with legs becomes one.</summary>
        Public Sub ConvertToFolderIfHasChildren()
            If HasOrders() Then IsFolder = True
        End Sub

        Public Sub MarkChildOrdersForRemoval()
            Orders.ForEach(Sub(o) o.MarkForRemoval())
        End Sub

        Public Sub MarkNonFolderChildOrdersForRemoval()
            Orders.Where(Function(o) Not o.IsFolder).ToList.ForEach(Sub(o) o.MarkForRemoval())
        End Sub

        Public Sub MarkNonFolderChildOrdersForRemovalByParentID(ParentGUID As String)
            Orders.Where(Function(o) Not o.IsFolder AndAlso CommonShared.StringEquals(o.ParentGUID, ParentGUID)).ToList.ForEach(Sub(o) o.MarkForRemoval())
        End Sub

        ''' <summary>Makes the order a market order (no limit or stop price).</summary>
        Public Sub ConvertToMarketOrder()
            priceType = EnumPriceType.Market
            limitPrice = 0
            stopPrice = 0
        End Sub

        ''' <summary>A condition that fired turns the order into a market order, unless it is a limit order.</summary>
        Public Sub ConvertToMarketOrderIfIsNotLimitType()
            If priceType <> EnumPriceType.Limit Then ConvertToMarketOrder()
        End Sub

        ''' <summary>The desk's own stop kinds go to the broker as a plain stop (trailing, synthetic, stop if touched) or stop limit (their limit forms).</summary>
        Public Sub ConcertToStopIfSendStoptoBrokerType()
            Select Case priceType
                Case EnumPriceType.TrailStopLimit, EnumPriceType.SyntheticStopLimit
                    priceType = EnumPriceType.StopLimit
                Case EnumPriceType.TrailStop, EnumPriceType.SyntheticStop, EnumPriceType.StopAtTop
                    priceType = EnumPriceType.STOP
                Case Else
                    If IsSpecialStopPriceType() Then priceType = EnumPriceType.STOP
            End Select
        End Sub

        ''' <summary>
        ''' The quote price a quote-priced type reads: bid, ask, last, mid, open, the previous close,
        ''' high, low; the VWAP types the day's typical price ((high + low + last) / 3, with the bid,
        ''' ask or mid in the last's place for VWAP_Bid/Ask/Mid). Other types: 0.
        ''' </summary>
        Public Shared Function GetBaseVariblePrice(p As EnumPriceType, q As Quote) As Decimal
            If q Is Nothing Then Return 0
            Select Case p
                Case EnumPriceType.Bid : Return q.bid
                Case EnumPriceType.Ask : Return q.ask
                Case EnumPriceType.Last : Return q.lastTrade
                Case EnumPriceType.Mid : Return q.mid
                Case EnumPriceType.Open : Return q.open
                Case EnumPriceType.Close : Return q.prevClose
                Case EnumPriceType.High : Return q.high
                Case EnumPriceType.Low : Return q.low
                Case EnumPriceType.VWAP : Return (q.high + q.low + q.lastTrade) / 3
                Case EnumPriceType.VWAP_Bid : Return (q.high + q.low + q.bid) / 3
                Case EnumPriceType.VWAP_Ask : Return (q.high + q.low + q.ask) / 3
                Case EnumPriceType.VWAP_Mid : Return (q.high + q.low + q.mid) / 3
            End Select
            Return 0
        End Function

        ''' <summary>The limit and stop prices rounded to the tick.</summary>
        Public Sub CorrectPrices(MinTick As Decimal)
            If MinTick <= 0 Then Return
            limitPrice = Math.Round(limitPrice / MinTick) * MinTick
            stopPrice = Math.Round(stopPrice / MinTick) * MinTick
        End Sub

        ''' <summary>The rules applied as the order is handed to a broker: its prices on its quote's tick (MinTick).</summary>
        Public Sub ApplyRulesJustBeforeOrderPlacement()
            If Quote IsNot Nothing Then CorrectPrices(Quote.MinTick)
        End Sub

        ''' <summary>Readies the order for the queue once its account and broker are set: every leg takes them and its root (SyncIDInfo).</summary>
        Public Sub ProcessPreOrderTask()
            SyncIDInfo()
        End Sub

        Public Function HasFilledOrders() As Boolean
            Return OrderHistory.Any(Function(h) h.IsCompletelyFilled) OrElse Orders.Any(Function(o) o.IsCompletelyFilled OrElse o.HasFilledOrders)
        End Function

        ''' <summary>The broker order numbers of this order's history.</summary>
        Public Function AssociatedOrderNumbers() As List(Of String)
            Dim l = OrderHistory.Where(Function(h) Not String.IsNullOrEmpty(h.orderId)).Select(Function(h) h.orderId)
            If _AssociatedOrderNumberList IsNot Nothing Then l = l.Concat(_AssociatedOrderNumberList)
            Return l.Distinct.ToList
        End Function

        ''' <summary>Links the broker's order number of leg e to this root, so the broker's reports for it find the root.</summary>
        Public Sub AddAssociatedOrderNumber(orderId As String, e As OrderBase)
            If String.IsNullOrEmpty(orderId) Then Exit Sub
            Dim h = If(e Is Nothing, Nothing, GetHistoricalOrderByOrderGUID(e.ItemGUID))
            If h IsNot Nothing Then h.orderId = orderId
            If _AssociatedOrderNumberList Is Nothing Then _AssociatedOrderNumberList = New List(Of String)
            If Not _AssociatedOrderNumberList.Contains(orderId) Then _AssociatedOrderNumberList.Add(orderId)
        End Sub

        ''' <summary>Whether o is one of the legs this root sent: by its broker order number or as an entry of the history.</summary>
        Public Function IsAssociated(o As OrderBase) As Boolean
            If o Is Nothing Then Return False
            If Not String.IsNullOrEmpty(o.orderId) AndAlso AssociatedOrderNumbers.Any(Function(n) CommonShared.StringEquals(n, o.orderId)) Then Return True
            Return Not String.IsNullOrEmpty(o.ItemGUID) AndAlso GetHistoricalOrderByOrderGUID(o.ItemGUID) IsNot Nothing
        End Function

        ''' <summary>Whether the broker's order orderId belongs to this root and has not been completely filled yet.</summary>
        Public Function IsAssociatedAndWaitingForFill(orderId As String) As Boolean
            If String.IsNullOrEmpty(orderId) OrElse Not AssociatedOrderNumbers.Any(Function(n) CommonShared.StringEquals(n, orderId)) Then Return False
            Dim h = GetHistoricalOrderByOrderID(orderId)
            Return h Is Nothing OrElse Not h.IsCompletelyFilled
        End Function

        ''' <summary>Takes the entries of order o out of the history.</summary>
        Public Sub RemoveHistoryItem(o As OrderBase)
            If o Is Nothing Then Exit Sub
            OrderHistory.RemoveAll(Function(h) CommonShared.StringEquals(h.ItemGUID, o.ItemGUID))
        End Sub

        ''' <summary>Gives every leg this order's quote (and so its symbol).</summary>
        Public Sub SyncOrderSymbol()
            For Each o In Orders
                o.Quote = Quote
                o.SyncOrderSymbol()
            Next
        End Sub

        ''' <summary>Turns the side of this order and of its legs into its reverse (entry to exit and back).</summary>
        Public Sub ConvertOrderAction()
            orderAction = GetReverseActionType(orderAction)
            For Each o In Orders
                o.ConvertOrderAction()
            Next
        End Sub

        Public Sub ReIssueClientID()
            clientOrderId = System.Guid.NewGuid.ToString("N")
        End Sub

        ''' <summary>Records now as the moment the order was prepared, so it is not executed outside its window.</summary>
        Public Sub TimeStamp()
            TimeStamped = Now
        End Sub

        ''' <summary>Asks for the user's permission before the order is placed, as the request says; the request shows the order's title (its side, quantity and symbol if none is given).</summary>
        Public Sub RequestPermission(e As Security.PermissionRequest)
            PermissionRequestType = e.PermissionRequestType
            PermissionState = Security.PermissionRequest.EnumPermissionState.Required
            If Not String.IsNullOrEmpty(e.AlertTitle) Then AlertTitle = e.AlertTitle
            If String.IsNullOrEmpty(AlertTitle) Then AlertTitle = GetExtendedVoiceMessage()
        End Sub

        ''' <summary>No permission is asked for, or it was granted.</summary>
        Public Function HasPermission() As Boolean
            Return PermissionRequestType = Security.PermissionRequest.EnumRequestType.NoneSet OrElse PermissionState = Security.PermissionRequest.EnumPermissionState.Granted
        End Function

        Public Sub ClearPermissions()
            PermissionState = Security.PermissionRequest.EnumPermissionState.None
        End Sub

        Public Function HasAlert() As Boolean
            Return AlertTarget <> AlertItem.EnumAlertTarget.None
        End Function

        Public Sub DropAlerts()
            AlertTarget = AlertItem.EnumAlertTarget.None
            AlertSound = AlertItem.EnumSounds.None
        End Sub

        Public Sub DropPriceConditions()
            PriceConditions.Clear()
        End Sub

        ''' <summary>
        ''' Forgets what the broker did with this order and its legs (numbers, status, fills,
        ''' attempts, history, permission), so it can be placed as a new order.
        ''' </summary>
        Public Sub Reset()
            orderId = Nothing
            clientOrderId = Nothing
            orderStatus = Nothing
            filledQuantity = 0
            executedPrice = 0
            ProcessedQuantity = 0
            TotalFilledOutstanding = 0
            orderPlacedTime = Nothing
            orderExecutedTime = Nothing
            PlacementAttempt = 0
            FailedAttempts = 0
            ResponseExecutedPrice = 0
            ResponseExecutedTime = Nothing
            ResponseWasCancelled = False
            OrderHistory.Clear()
            ClearPermissions()
            For Each o In Orders
                o.Reset()
            Next
        End Sub

        ''' <summary>The side a for the quote type: the option form (buy to open ...) for options, else the stock form.</summary>
        Public Shared Function ConvertOrderAction(a As enumOrderAction, t As Quote.EnumType) As enumOrderAction
            If t = Quote.EnumType.Option Then
                Select Case a
                    Case enumOrderAction.Buy : Return enumOrderAction.Buy_Open
                    Case enumOrderAction.Sell, enumOrderAction.Sell_to_Cover : Return enumOrderAction.Sell_Close
                    Case enumOrderAction.SellShort : Return enumOrderAction.Sell_Open
                    Case enumOrderAction.Buy_to_Cover : Return enumOrderAction.Buy_Close
                End Select
            Else
                Select Case a
                    Case enumOrderAction.Buy_Open : Return enumOrderAction.Buy
                    Case enumOrderAction.Sell_Close : Return enumOrderAction.Sell
                    Case enumOrderAction.Sell_Open : Return enumOrderAction.SellShort
                    Case enumOrderAction.Buy_Close : Return enumOrderAction.Buy_to_Cover
                End Select
            End If
            Return a
        End Function

        ''' <summary>A multi-leg option order (a spread).</summary>
        Public Function IsAdvancedOptionOrdertype() As Boolean
            Return orderType = EnumOrderType.enum_ORDER_Option_Spread_Contract
        End Function

        ''' <summary>A condition asks for the cancel.</summary>
        Public Sub CancelByCondition()
            RequestCancel()
        End Sub

        Public Function HasSelectionSymbols() As Boolean
            Return SymbolSelector IsNot Nothing AndAlso SymbolSelector.Enabled
        End Function

        ''' <summary>
        ''' Whether the order can be placed; Errors says what is missing: each order that goes
        ''' out (each leg at any depth, an entry with its exits below it too, or this order when
        ''' it has no legs; not a folder of legs) needs a symbol (or a symbol selector above it
        ''' that gives one) and a quantity.
        ''' </summary>
        Public Overrides Function IsValid() As Boolean
            Errors.Clear()
            AddLegProblems(Errors, False, True)
            Return Not Errors.HasErrors
        End Function

        Private Sub AddLegProblems(e As Errors, symbolSelected As Boolean, Optional isRoot As Boolean = False)
            symbolSelected = symbolSelected OrElse HasSelectionSymbols()
            If Not (HasOrders() AndAlso (isRoot OrElse IsFolder)) Then
                If String.IsNullOrEmpty(symbol) AndAlso Not symbolSelected Then e.Add("The order has no symbol.")
                If orderedQuantity <= 0 Then e.Add("The order's quantity must be greater than 0.")
            End If
            Orders.ForEach(Sub(o) o.AddLegProblems(e, symbolSelected))
        End Sub

        ''' <summary>The order as the activity alerts (placed, filled, cancelled) speak it: its side, quantity and symbol.</summary>
        Public Function GetExtendedVoiceMessage() As String Implements Interfaces.ISupportExtendedVoiceMessage.GetExtendedVoiceMessage
            Return String.Format("{0} {1} {2}", orderAction.ToString.Replace("_", " "), orderedQuantity, symbol)
        End Function

        Public Function ContainsEntryOrder() As Boolean
            Return IsEnteringTrade OrElse Orders.Any(Function(o) o.ContainsEntryOrder)
        End Function

        ''' <summary>Drops the conditions of the entry legs (this order and its legs that enter a trade).</summary>
        Public Sub StripEntryOrderConditions()
            If IsEnteringTrade Then DropAllConditions()
            For Each o In Orders
                o.StripEntryOrderConditions()
            Next
        End Sub

        ''' <summary>Disabled conditions are dropped (they would never run).</summary>
        Public Sub DropDisabledStrategies()
            For Each l In {Conditions, CancelConditions, PriceConditions}
                For Each c In l.Where(Function(x) x Is Nothing OrElse Not x.IsEnabled).ToList
                    l.Remove(c)
                Next
            Next
        End Sub

        ''' <summary>Each leg's side in the form its quote type takes (option or stock).</summary>
        Public Sub SyncOrderActionsPerQuoteType()
            If Quote IsNot Nothing Then orderAction = ConvertOrderAction(orderAction, Quote.type)
            For Each o In Orders
                o.SyncOrderActionsPerQuoteType()
            Next
        End Sub

        Public Sub SyncAccountID()
            For Each o In Orders
                o.accountID = accountID
                o.SyncAccountID()
            Next
        End Sub

        Public Sub SyncPriceType()
            For Each o In Orders
                o.priceType = priceType
                o.SyncPriceType()
            Next
        End Sub

        Public Sub SyncGroupType()
            For Each o In Orders
                o.groupOrderType = groupOrderType
                o.SyncGroupType()
            Next
        End Sub

        Public Function IsExpiredRobotOrderToBeRemoved() As Boolean
            Return IsRobotOrder AndAlso IsExpired()
        End Function

        Public Function IsCancelledRobotOrderToBeRemoved() As Boolean
            Return IsRobotOrder AndAlso IsCancelled()
        End Function

        ''' <summary>An order of the robot that has not reached the broker yet (it has no order id).</summary>
        Public Function IsUnProcessedRobotOrder(RobotGUID As String) As Boolean
            Return IsRobotOrder AndAlso CommonShared.StringEquals(Me.RobotGUID, RobotGUID) AndAlso String.IsNullOrEmpty(orderId)
        End Function

        ''' <summary>A broker account's single order (no folder, no legs) not yet sent, or a modification of a sent one (it keeps its order id), that can still execute: what the provider engine places.</summary>
        Public Function IsExecutableLiveSingularOrder() As Boolean
            Return Not IsFolder AndAlso Not HasOrders() AndAlso Not IsPracticeAccount() AndAlso (String.IsNullOrEmpty(orderId) OrElse IsModifedOrder) AndAlso IsExecutableOrder(False)
        End Function

        ''' <summary>
        ''' The order can still execute: not filled, cancelled, rejected, expired or marked for
        ''' removal; with IncludeChildren, or one of its child orders can.
        ''' </summary>
        Public Function IsExecutableOrder(IncludeChildren As Boolean) As Boolean
            If Not (IsCompletelyFilled() OrElse IsCancelled() OrElse IsRejected() OrElse IsExpired() OrElse MarkedForRemoval) Then Return True
            Return IncludeChildren AndAlso Orders.Any(Function(o) o.IsExecutableOrder(True))
        End Function

        ''' <summary>A pending permission was not answered within Permission_Pending_TimeOut_In_Minutes of the request (TimeStamp).</summary>
        Public Function PermissionHasTimedOut() As Boolean
            Return PermissionState = Security.PermissionRequest.EnumPermissionState.Pending AndAlso Permission_Pending_TimeOut_In_Minutes > 0 AndAlso
                Now > TimeStamped.AddMinutes(Permission_Pending_TimeOut_In_Minutes)
        End Function

        ''' <summary>The side that enters a position of the given type on the quote (buy to open / sell to open for options).</summary>
        Public Shared Function GetEnteringOrderAction(q As Quote, e As AccountPosition.EnumLongShort) As enumOrderAction
            Return ConvertOrderAction(If(e = AccountPosition.EnumLongShort.Short, enumOrderAction.SellShort, enumOrderAction.Buy), If(q Is Nothing, Quote.EnumType.Stock, q.type))
        End Function

        ''' <summary>The trigger type of a price type (the stop-if-touched and if-trade types have one each; stop limit and stop their own).</summary>
        Public Shared Function ConvertEnumTriggerType(p As EnumPriceType) As EnumTriggerType
            Select Case p
                Case EnumPriceType.StopTouchedTrailAuto : Return EnumTriggerType.ConditionalPriceTrailIfTouchedAuto
                Case EnumPriceType.StopTouchedBracket : Return EnumTriggerType.ConditionalPriceStopIfTouchedBracket
                Case EnumPriceType.StopTouchedIfGTLast : Return EnumTriggerType.ConditionalPriceStopIfTouchedGTLast
                Case EnumPriceType.StopTouchedIfLTLast : Return EnumTriggerType.ConditionalPriceStopIfTouchedLTLast
                Case EnumPriceType.StopTouchedIfGTBid : Return EnumTriggerType.ConditionalPriceStopIfTouchedGTBid
                Case EnumPriceType.StopTouchedIfLTBid : Return EnumTriggerType.ConditionalPriceStopIfTouchedLTBid
                Case EnumPriceType.StopTouchedIfGTAsk : Return EnumTriggerType.ConditionalPriceStopIfTouchedGTAsk
                Case EnumPriceType.StopTouchedIfLTAsk : Return EnumTriggerType.ConditionalPriceStopIfTouchedLTAsk
                Case EnumPriceType.StopTouchedIfGTMid : Return EnumTriggerType.ConditionalPriceStopIfTouchedGTMid
                Case EnumPriceType.StopTouchedIfLTMid : Return EnumTriggerType.ConditionalPriceStopIfTouchedLTMid
                Case EnumPriceType.StopTouchedIfGTTrade : Return EnumTriggerType.ConditionalPriceStopIfTouchedGTTrade
                Case EnumPriceType.StopTouchedIfLTTrade : Return EnumTriggerType.ConditionalPriceStopIfTouchedLTTrade
                Case EnumPriceType.StopTouchedIfLTorEqTrade : Return EnumTriggerType.ConditionalPriceStopIfTouchedLTEqTrade
                Case EnumPriceType.IfTrade_LTrade : Return EnumTriggerType.LimitTrigger1MarketTradeLT
                Case EnumPriceType.IfTrade_GTorEqTrade : Return EnumTriggerType.LimitTrigger1MarketTradeGTEq
                Case EnumPriceType.IfTrade_GTrade : Return EnumTriggerType.LimitTrigger1MarketTradeGT
                Case EnumPriceType.IfTrade_ETrade : Return EnumTriggerType.LimitTrigger1MarketTradeEq
                Case EnumPriceType.IfTrade_LTorEqTrade : Return EnumTriggerType.LimitTrigger1MarketTradeLessOrEqual
                Case EnumPriceType.IfTrade_NETrade : Return EnumTriggerType.LimitTrigger1MarketTradeNEq
                Case EnumPriceType.StopLimit, EnumPriceType.Stop_Limit : Return EnumTriggerType.StopLimit
                Case EnumPriceType.STOP : Return EnumTriggerType.StopMarket
                Case Else : Return EnumTriggerType.None
            End Select
        End Function

        ''' <summary>
        ''' Gives the order a price condition for the trigger: the quote's ask, bid, mid or last
        ''' price (trade = last) at or above Price for the Above/GT triggers, at or below for the
        ''' Below/LT ones; the other triggers follow the last price, upwards for a short position
        ''' (its stop is above) and downwards for a long one.
        ''' </summary>
        Public Shared Sub AttachTriggerConditionsBase(o As Order, t As EnumTriggerType, q As Quote, Price As Decimal, IsSoldShort As Boolean)
            If o Is Nothing Then Exit Sub
            Dim n = t.ToString
            Dim above As Boolean
            If n.StartsWith("Above_") OrElse n.Contains("IfTouchedGT") OrElse n.Contains("MarketTradeGT") Then
                above = True
            ElseIf n.StartsWith("Below_") OrElse n.Contains("IfTouchedLT") OrElse n.Contains("MarketTradeL") Then
                above = False
            Else
                above = IsSoldShort
            End If
            Dim follow = EnumConditionFollowPrice.Last
            If n.EndsWith("Ask") Then follow = EnumConditionFollowPrice.Ask
            If n.EndsWith("Bid") Then follow = EnumConditionFollowPrice.Bid
            If n.EndsWith("Mid") OrElse n.EndsWith("Midpoint") Then follow = EnumConditionFollowPrice.Mid
            o.PriceConditions.Add(New MarketCondition With {
                .Title = t.ToString.Replace("_", " ") & " " & Price.ToString(Globalization.CultureInfo.InvariantCulture),
                .ConditionType = If(above, MarketCondition.EnumConditionTypes.QuoteAbove, MarketCondition.EnumConditionTypes.QuoteBelow),
                .GroupType = MarketCondition.EnumGroupType.B_PriceConditions,
                .Quote = If(q, o.Quote), .conditionFollowPrice = follow,
                .Value1 = CStr(Price)})
        End Sub

        Public Sub DropAllConditions()
            DropLegConditions()
            CancelConditions.Clear()
            PriceConditions.Clear()
        End Sub

        Public Sub DropCancelConditions()
            CancelConditions.Clear()
        End Sub

        ''' <summary>Drops this leg's own conditions (the A group).</summary>
        Public Sub DropLegConditions()
            Conditions.Clear()
        End Sub

        Public Sub DropSession()
            Session.Clear()
        End Sub

        Public Sub DropSubOrders()
            Orders.Clear()
        End Sub

        Public Sub DropSymbolsSelector()
            SymbolSelector = Nothing
        End Sub

        Public Overrides Sub RemoveRobotInfo()
            MyBase.RemoveRobotInfo()
            For Each o In Orders
                o.RemoveRobotInfo()
            Next
        End Sub

        Public Shared Shadows Function GetPracticeAccountID() As String
            Return GetPracticeAccountIDShared()
        End Function

    End Class

End Namespace
