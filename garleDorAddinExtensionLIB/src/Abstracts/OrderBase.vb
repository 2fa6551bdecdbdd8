Namespace Abstracts

    ''' <summary>
    ''' The fields every order shares (account, symbol and quote, side, price type and prices,
    ''' quantities, status, term, times, links to its root and parent) and the rules of the order
    ''' sides: which enter or exit a trade, are short or option sides, and their reverses.
    ''' </summary>
    <Serializable()> Public Class OrderBase
        Inherits OrderBaseSupersub

        ''' <summary>
        ''' The order's side. Saved files keep these numbers; the other names are aliases of the
        ''' same value (broker spellings).
        ''' </summary>
        Public Enum enumOrderAction
            None = 0
            Buy = 1
            Sell = 2
            SellShort = 3
            Buy_to_Cover = 4
            Buy_Open = 5
            Sell_Open = 6
            Buy_Close = 7
            Sell_Close = 8
            Sell_to_Cover = 9
            NoneSet = None
            [Nothing] = None
            Order_Default = None
            sell_short = SellShort
            SSHR = SellShort
            BuyToCover = Buy_to_Cover
            COV = Buy_to_Cover
            BuyToOpen = Buy_Open
            BuyToOpen_Option = Buy_Open
            SellToOpen = Sell_Open
            SellToOpen_Option = Sell_Open
            SSEL = Sell_Open
            BuyToClose = Buy_Close
            BuyToClose_Option = Buy_Close
            SBUY = Buy_Close
            SellToClose = Sell_Close
            SellToClose_Option = Sell_Close
            CSEL = Sell_Close
        End Enum

        Public Enum EnumPriceType
            Limit
            Market
            Invalid
            [STOP]
            Stop_Limit
            Deactivate_Order_Leg
            onMissedTrade
            NoType_Disabled
            Trailing
            IfTrade_LTrade
            IfTrade_GTorEqTrade
            IfTrade_GTrade
            IfTrade_ETrade
            IfTrade_LTorEqTrade
            IfTrade_NETrade
            IfTrade
            StopTouchedTrailAuto
            StopTouchedBracket
            StopTouchedIfGTLast
            StopTouchedIfLTLast
            StopTouchedIfGTBid
            StopTouchedIfLTBid
            StopTouchedIfGTAsk
            StopTouchedIfLTAsk
            StopTouchedIfGTMid
            StopTouchedIfLTMid
            StopTouchedIfGTTrade
            StopTouchedIfLTTrade
            StopTouchedIfLTorEqTrade
            StopTouching
            None
            StopLimit
            NET
            MarketOnClose
            enum_PriceType_LimitOrMarket
            enum_PriceType_MarketOrLimitOnCloseStop
            enum_PriceType_BasisPoint
            enum_PriceType_Orders
            enum_PriceType_Net
            enum_PriceType_MarketOnCloseStop
            StoplimitMOC
            AllOrNone
            Bid
            Ask
            Last
            Mid
            Open
            Close
            VWAP
            VWAP_Bid
            VWAP_Ask
            VWAP_Mid
            High
            Low
            PassThrough
            TrailStopLimit
            StopAtTop
            TrailStop
            SyntheticStop
            SyntheticStopLimit
            TrailLimit
            LimitOnOpen
            LimitOnClose
            ''' <summary>A leg that carries only the conditions of the linked legs it holds: it is not placed, its folders open up instead.</summary>
            Linked_Order_With_Condition
            Limit_OnOpen = LimitOnOpen
            Limit_OnClose = LimitOnClose
        End Enum

        Public Enum EnumOrderStatus
            Open
            INTERNALLY_DEFINED
            FILLED
            Ready_Running_Triggered_Armed_Queued
            Submitted
            Cancelled
            Expired
            PendingCancel
            Rejected
            FilledFully
            NoneSet
            FilledPartially
            Unknown
            Complete
            Prepared
            Pending
            PartialFill
            Unkown
            Robot_Working
            NotSet
            Working
            AddedToOrderQue
            Order_Pair_Removed
            Queued_Valid_Conditions_Executing
            OrderExecuted
            Cancel_Delete
            Cancel_Pending
            Executed
            Canceled
            Held
            Pending_Cancelation
            OrderSent_SentToMkt_AcceptedByMkt
            DoneForDay_Executed_FullyFilled_Internal
            CnxlConfirmed_Canceled
            AwaitingCancellation
            PartialCanceled
            PartialExecuted
            Edited
            Replaced
            [Nothing]
            Cancel
            AtExchange
            Completed
            New_ReadyForTransmit
            Pending_Entry
            Zero_Unknown
            ok_next_market_order
            ok_open_market_order
            partially_filled_cancel_pending
            ''' <summary>The legs of a folder were dropped because a condition cancelled the order.</summary>
            AllOrdersCancelledByConditions
            Rejected_By_Broker = Rejected
            Prepare = Prepared
        End Enum

        Public Enum EnumTriggerType
            Above_Ask
            Above_Bid
            Above_Last
            Above_Midpoint
            Below_Ask
            Below_Bid
            Below_Last
            Below_Midpoint
            LimitTrigger1MarketTradeLT
            LimitTrigger1MarketTradeGTEq
            LimitTrigger1MarketTradeGT
            LimitTrigger1MarketTradeEq
            LimitTrigger1MarketTradeLessOrEqual
            LimitTrigger1MarketTradeNEq
            LimitEmbededCondTrade
            ConditionalPriceTrailIfTouchedAuto
            ConditionalPriceStopIfTouchedBracket
            ConditionalPriceStopIfTouchedGTLast
            ConditionalPriceStopIfTouchedLTLast
            ConditionalPriceStopIfTouchedGTBid
            ConditionalPriceStopIfTouchedLTBid
            ConditionalPriceStopIfTouchedGTAsk
            ConditionalPriceStopIfTouchedLTAsk
            ConditionalPriceStopIfTouchedGTMid
            ConditionalPriceStopIfTouchedLTMid
            ConditionalPriceStopIfTouchedGTTrade
            ConditionalPriceStopIfTouchedLTTrade
            ConditionalPriceStopIfTouchedLTEqTrade
            LimitEmbededCondStop
            NotSet
            Contingent_Entry
            ''' <summary>An add-in trigger (the price tower's trigger menu lists the add-ins under value 99).</summary>
            UserCondition = 99
            StopMarket
            None
            StopLimit
        End Enum

        ''' <summary>The point a leg stands for. The price tower's Entry, Target and Stop (StopDropDown) are the same points as EntryPrice, TargetProfit and StopLoss; each value's names are declared in value order, the tower's last, where ToString's binary search over the sorted values (Mono, .NET Framework) finds the tower's name.</summary>
        Public Enum EnumOrderPointType
            Sell_Point
            EntryPrice = 4
            Entry = EntryPrice
            StopLoss
            StopDropDown = StopLoss
            [Stop] = StopLoss
            None = 7
            Limit
            Stop_Trigger
            TargetProfit
            Target = TargetProfit
            Linked_Stop_Order
        End Enum

        Public Enum EnumOrderTerm
            Day
            None
            GTC
            Good_till_Extended_Day
            AllOrNone
            FillOrKill
            ImmediateOrCancel
            OnMOC
            Trade_Session
            Day_Order = Day
            NoneSet = None
            Good_till_Cancel = GTC
            GoodTillCanceled = GTC
            GoodTillExtendedDay = Good_till_Extended_Day
            FAK = FillOrKill
            Fill_or_Kill = FillOrKill
            Immediate_or_Cancel = ImmediateOrCancel
        End Enum

        Public Enum EnumOrderType
            [Single]
            [Option]
            Stock
            Template
            none
            Primary
            LinkedLeg
            LimitOrder
            enum_ORDER_Option_Contract
            enum_ORDER_Option_Manage
            enum_ORDER_Market_Contract
            enum_ORDER_Option_Spread_Contract
            enum_ORDER_Limit_Contract
            CAT_Status_Order
            CAT_Strategy
            CAT_CrossOver
            Market
            Simple_Execute
            Watch
            NoneSet = none
        End Enum

        Public Enum EnumRoutingDestination
            Backtest
            NewYorkStockExchange
            enum_Routing_AgentToTradeAsAgent
            Auto
            Autoselect
        End Enum

        Public Enum EnumPendingOrderBehavior
            None
            Standard
            Do_Not_Put_Root_Order_To_Pending
            KeepPending
            Transactional
            Place_once_Child_Trades_Are_All_Closed
            Place_once_Main_Order_is_Filled
        End Enum

        Public Enum EnumCancelledOrderBehavior
            Cancel_All
            Silent
            Notify_Client
            KeepPending
            Repeat
            PauseAndPlayLater
        End Enum

        Public Enum EnumRejectedOrderBehavior
            None
            Notify_Client
            Silent
        End Enum

        Public Enum EnumRelativePriceLegType
            None
            Business_Days
            NotSet
        End Enum

        Public Enum EnumConditionFollowPrice
            Ask
            Bid
            Last
            Mid
            NotSpecified
        End Enum

        ''' <summary>Which order sides a form offers: the usual ones, or every side for condition (robot) orders.</summary>
        Public Enum EnumOrderActionTypeCategory
            Normal
            Condition
        End Enum

        Public Enum EnumOrderLegType
            None
        End Enum
        Public Const PracticeAccountID As String = "PRACTICE"

        Public Enum EnumMarketSession
            Regular
            ExtendedHours
            enum_MarketSession_CollarTime
            Normal = Regular
            Extended = ExtendedHours
        End Enum

        Public Property marketSession As EnumMarketSession
        Public Property allOrNone As Boolean
        Public Property reserveOrder As Boolean
        Public Property reserveQuantity As Decimal
        Public Property ShareConversionType As MarketMath.EnumShareConversionType
        Public Property groupOrderType As EnumGroupOrderType
        Public Property VariablePriceOffset As Decimal
        Public Property UseExpires As Boolean
        Public Property Expires As DateTime
        Public Property LastAssociatedOrderStatus As EnumOrderStatus
        Public Property Permission_Pending_TimeOut_In_Minutes As Integer
        Public Property FailedAttempts As Integer
        Public Property ProcessedQuantity As Decimal

        Public Function IsExpired() As Boolean
            Return IsExpired(Now)
        End Function

        ''' <summary>Whether the order has expired at the time d (the program's current time, a back-test's clock on its route).</summary>
        Public Function IsExpired(d As DateTime) As Boolean
            Return UseExpires AndAlso d > Expires
        End Function

        Public Function IsMarketPriceType() As Boolean
            Return priceType = EnumPriceType.Market OrElse priceType = EnumPriceType.MarketOnClose
        End Function

        Public Function IsLimitPriceType() As Boolean
            Select Case priceType
                Case EnumPriceType.Limit, EnumPriceType.Stop_Limit, EnumPriceType.StopLimit, EnumPriceType.TrailLimit, EnumPriceType.TrailStopLimit, EnumPriceType.SyntheticStopLimit, EnumPriceType.StoplimitMOC
                    Return True
            End Select
            Return IsSpecialLimitPriceType()
        End Function

        ''' <summary>The limit types priced from the quote when they go out (at the bid, the ask, the day's high ...).</summary>
        Public Function IsSpecialLimitPriceType() As Boolean
            Select Case priceType
                Case EnumPriceType.Bid, EnumPriceType.Ask, EnumPriceType.Last, EnumPriceType.Mid, EnumPriceType.Open, EnumPriceType.Close,
                     EnumPriceType.VWAP, EnumPriceType.VWAP_Bid, EnumPriceType.VWAP_Ask, EnumPriceType.VWAP_Mid, EnumPriceType.High, EnumPriceType.Low
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>The stop types the desk works itself (stop at top, trailing, synthetic, stop if touched) before a plain order goes out.</summary>
        Public Function IsSpecialStopPriceType() As Boolean
            Select Case priceType
                Case EnumPriceType.StopAtTop, EnumPriceType.TrailStop, EnumPriceType.SyntheticStop, EnumPriceType.SyntheticStopLimit
                    Return True
            End Select
            Return IsStopTouchedPriceType()
        End Function

        Private Function IsStopTouchedPriceType() As Boolean
            Return priceType >= EnumPriceType.StopTouchedTrailAuto AndAlso priceType <= EnumPriceType.StopTouchedIfLTorEqTrade
        End Function

        ''' <summary>The offset added to a price: VariablePriceOffset itself, or that percentage of the price (2 on 50 gives 1).</summary>
        Private Function GetOffset(price As Decimal, o As OrderBase) As Decimal
            Return If(o.TrailByType = EnumTrailByType.Value, o.VariablePriceOffset, price * (o.VariablePriceOffset / 100))
        End Function

        ''' <summary>The stop the order goes out with once its trigger price is known: the stop it was given, else the trigger price plus its offset.</summary>
        Public Function GetFinalStopPrice(price As Decimal, o As OrderBase) As Decimal
            If o.stopPrice > 0 Then Return o.stopPrice
            Return price + GetOffset(price, o)
        End Function

        ''' <summary>The limit of a quote-priced limit type: the quote's price plus the offset (bid 10 and offset -0.05 give 9.95).</summary>
        Public Function GetFinalLimitPrice(price As Decimal, o As OrderBase) As Decimal
            Return price + GetOffset(price, o)
        End Function

        ''' <summary>The price a trailing order watches: the last trade, else the bid or ask.</summary>
        Public Function GetTrailConditionPrice(q As Quote) As Decimal
            Return If(q Is Nothing, 0D, q.GetFirstPriceAboveZeroOfLast_Bid_ASk())
        End Function

        ''' <summary>
        ''' Moves the trail's trigger with the market, never back: an order that triggers when the
        ''' price rises to it (a buy, a short cover) keeps its trigger trailPrice above the lowest
        ''' price seen; one that triggers when the price falls (a sale, a short sale) keeps it
        ''' trailPrice below the highest (by value, or in percent when TrailByType is not Value).
        ''' </summary>
        Public Sub SetTrailTriggerPrice(q As Quote)
            Dim p = GetTrailConditionPrice(q)
            If p <= 0 Then Exit Sub
            Dim offset = If(TrailByType = EnumTrailByType.Value, trailPrice, p * trailPrice / 100)
            If IsEnteringTrade <> IsSoldShort Then
                If triggerPrice <= 0 OrElse p + offset < triggerPrice Then triggerPrice = p + offset
            Else
                If p - offset > triggerPrice Then triggerPrice = p - offset
            End If
        End Sub

        Public Function IsStopPriceType() As Boolean
            Select Case priceType
                Case EnumPriceType.STOP, EnumPriceType.Stop_Limit, EnumPriceType.StopLimit, EnumPriceType.TrailStop, EnumPriceType.TrailStopLimit, EnumPriceType.SyntheticStop, EnumPriceType.SyntheticStopLimit, EnumPriceType.StoplimitMOC, EnumPriceType.StopAtTop
                    Return True
            End Select
            Return IsStopTouchedPriceType()
        End Function

        ''' <summary>Whether placing the order needs the current quote: market and trailing prices, or a share conversion.</summary>
        Public Function RequiresCurrentQuote() As Boolean
            Return IsMarketPriceType() OrElse IsVariablePriceType(priceType) OrElse RequiresSharesLotsConversion()
        End Function

        ''' <summary>Whether the quantity is given in another unit than shares (lots, a dollar amount, a percentage).</summary>
        Public Function RequiresSharesLotsConversion() As Boolean
            Return ShareConversionType <> MarketMath.EnumShareConversionType.Shares
        End Function

        Public Property priceType As EnumPriceType = EnumPriceType.Limit
        Public Property limitPrice As Decimal
        Public Property stopPrice As Decimal
        <Attributes.ShowDatabaseField> Public Property orderAction As enumOrderAction = enumOrderAction.Buy
        <Attributes.ShowDatabaseField> Public Property orderedQuantity As Decimal
        <Attributes.ShowDatabaseField> Public Property filledQuantity As Decimal
        <Attributes.ShowDatabaseField, Attributes.SQLDataTypeDescription(DataType:=SqlDbType.Decimal, Size:="18,5")> Public Property executedPrice As Decimal
        Private _orderStatus As EnumOrderStatus
        ''' <summary>The order's status; a change redraws the order's row in the views (with the fill, price and times set beside it).</summary>
        Public Property orderStatus As EnumOrderStatus
            Get
                Return _orderStatus
            End Get
            Set(value As EnumOrderStatus)
                _orderStatus = value
                NotifyChange(String.Empty)
            End Set
        End Property
        Public Property orderTerm As EnumOrderTerm
        <Attributes.ShowDatabaseField> Public Property orderType As EnumOrderType
        Public Property orderPlacedTime As DateTime
        <Attributes.ShowDatabaseField> Public Property orderExecutedTime As DateTime
        <Attributes.ShowDatabaseField> Public Property OrderPointType As EnumOrderPointType
        Public Property OrderOrigin As EnumOrderOrigin
        Public Property CancelledOrderBehavior As EnumCancelledOrderBehavior
        Public Property RejectedOrderBehavior As EnumRejectedOrderBehavior
        Public Property PendingOrderBehavior As EnumPendingOrderBehavior
        Public Property TriggerType As EnumTriggerType
        Public Property ParentGUID As String
        Public Property RootOrderGUID As String
        Public Property IsLinked As Boolean
        Public Property IsModifiedOrder As Boolean
        Public Property Message As String
        ''' <summary>
        ''' Places the order for the account: its ID and broker, and its name when it has one.
        ''' </summary>
        Public Sub AlignAccountInfo(e As AccountBase)
            accountID = e.accountID
            BrokerID = e.BrokerID
            If e.accountName <> Nothing Then AccountName = e.accountName
        End Sub

        Public Property PlacementAttempt As Integer

        ''' <summary>The order's quote.</summary>
        Public Function ConvertToQuote() As Quote
            Return Quote
        End Function
        Public Property IsModifedOrder As Boolean
            Get
                Return IsModifiedOrder
            End Get
            Set(value As Boolean)
                IsModifiedOrder = value
            End Set
        End Property
        ''' <summary>The add-in trigger (its input and add-in) that must fire before the order is placed.</summary>
        Public Property CustomTrigger As Addin.InputAndAddinReference
        Public Property trailPrice As Decimal
        Public Property triggerPrice As Decimal

        Public Function HasCustomTrigger() As Boolean
            Return CustomTrigger IsNot Nothing
        End Function

        Public Overridable Sub RemoveRobotInfo()
            RobotGUID = Nothing
        End Sub

        Public Sub DropCustomTriggerInfo()
            CustomTrigger = Nothing
        End Sub

        ''' <summary>Whether the price type moves the order's prices with the market.</summary>
        Public Function IsTrailing() As Boolean
            Return IsVariablePriceType(priceType)
        End Function
        Public Property RobotGUID As String
        Public Property StrategyID As String
        Public Property Flag As String
        Public Property OrderHistory As New List(Of OrderHistoryReference)

        Private _Quote As New Quote
        <Xml.Serialization.XmlIgnore()> Public Overridable Property Quote As Quote
            Get
                Return _Quote
            End Get
            Set(value As Quote)
                _Quote = value
            End Set
        End Property

        ''' <summary>The order's symbol, kept in its quote.</summary>
        <Attributes.ShowDatabaseField> Public Property symbol As String
            Get
                Return If(_Quote Is Nothing, Nothing, _Quote.symbol)
            End Get
            Set(value As String)
                If _Quote Is Nothing Then _Quote = New Quote
                _Quote.symbol = value
            End Set
        End Property

        Public ReadOnly Property IsRobotOrder As Boolean
            Get
                Return Not String.IsNullOrEmpty(RobotGUID)
            End Get
        End Property

        ''' <summary>Whether the order trades the short side: a short sale or its cover (as the fill, price and trail rules read it).</summary>
        Public ReadOnly Property IsSoldShort As Boolean
            Get
                Return IsShortAction(GetEntryActionType(orderAction))
            End Get
        End Property

        Public ReadOnly Property IsEnteringTrade As Boolean
            Get
                Return IsEnteringAction(orderAction)
            End Get
        End Property

        Public ReadOnly Property IsExitingTrade As Boolean
            Get
                Return Not IsEnteringAction(orderAction) AndAlso orderAction <> enumOrderAction.None
            End Get
        End Property

        ''' <summary>Whether this is a plain share trade (not an option side or an option quote).</summary>
        Public ReadOnly Property IsCommonTrade As Boolean
            Get
                Return Not IsOptionOrderAction(orderAction) AndAlso (Quote Is Nothing OrElse Not Quote.IsOption)
            End Get
        End Property

        ''' <summary>Whether s undoes e: same account and symbol, the opposite side (quantities aside).</summary>
        Public Function CanReverseTransactionIgnoreQuantity(s As OrderBase) As Boolean
            Return s IsNot Nothing AndAlso CommonShared.StringEquals(accountID, s.accountID) AndAlso CommonShared.StringEquals(symbol, s.symbol) _
                AndAlso IsEnteringTrade <> s.IsEnteringTrade AndAlso GetReverseActionType(orderAction) = s.orderAction
        End Function

        Public Function IsCancelled() As Boolean
            Select Case orderStatus
                Case EnumOrderStatus.Cancelled, EnumOrderStatus.Canceled, EnumOrderStatus.Cancel, EnumOrderStatus.Cancel_Delete, EnumOrderStatus.CnxlConfirmed_Canceled, EnumOrderStatus.PartialCanceled, EnumOrderStatus.Expired
                    Return True
            End Select
            Return False
        End Function

        Public Function IsRejected() As Boolean
            Return orderStatus = EnumOrderStatus.Rejected
        End Function

        ''' <summary>Whether the whole ordered quantity has filled.</summary>
        Public Function IsCompletelyFilled() As Boolean
            Select Case orderStatus
                Case EnumOrderStatus.FILLED, EnumOrderStatus.FilledFully, EnumOrderStatus.Executed, EnumOrderStatus.OrderExecuted, EnumOrderStatus.DoneForDay_Executed_FullyFilled_Internal
                    Return True
            End Select
            Return orderedQuantity > 0 AndAlso filledQuantity >= orderedQuantity
        End Function

        ''' <summary>Whether the order is still working and can be cancelled.</summary>
        ''' <summary>Asks the broker to cancel the order (it stays listed with its status).</summary>
        Public Sub RequestCancel()
            orderStatus = EnumOrderStatus.PendingCancel
        End Sub

        Public Function IsCancelRequestedByAnyType() As Boolean
            Select Case orderStatus
                Case EnumOrderStatus.PendingCancel, EnumOrderStatus.Cancel_Pending, EnumOrderStatus.Pending_Cancelation, EnumOrderStatus.AwaitingCancellation
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>Whether the order waits in the program's queue (not yet at the broker).</summary>
        Public Function IsQueued() As Boolean
            Select Case orderStatus
                Case EnumOrderStatus.AddedToOrderQue, EnumOrderStatus.Queued_Valid_Conditions_Executing, EnumOrderStatus.Ready_Running_Triggered_Armed_Queued
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>The net and combination price types of multi-leg option orders.</summary>
        Public Function IsAdvancedOptionPriceType() As Boolean
            Select Case priceType
                Case EnumPriceType.NET, EnumPriceType.enum_PriceType_Net, EnumPriceType.enum_PriceType_LimitOrMarket, EnumPriceType.enum_PriceType_MarketOrLimitOnCloseStop,
                     EnumPriceType.enum_PriceType_BasisPoint, EnumPriceType.enum_PriceType_Orders, EnumPriceType.enum_PriceType_MarketOnCloseStop
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>The side of the position the order trades: short for a short sale and its cover, else long.</summary>
        Public Function AccountPositionType() As AccountPosition.EnumLongShort
            Return If(IsShortAction(GetEntryActionType(orderAction)), AccountPosition.EnumLongShort.Short, AccountPosition.EnumLongShort.Long)
        End Function

        Public Function CanCancel() As Boolean
            Return Not (IsCancelled() OrElse IsRejected() OrElse IsCompletelyFilled() OrElse orderStatus = EnumOrderStatus.PendingCancel OrElse orderStatus = EnumOrderStatus.Cancel_Pending)
        End Function

        ''' <summary>An order can be changed (cancel and replace) while it can still be cancelled.</summary>
        Public Function CanModify() As Boolean
            Return CanCancel()
        End Function

        ''' <summary>Whether the account is one of the practice accounts (PRACTICE, PRACTICE_1 ...).</summary>
        Public Shared Overloads Function IsPracticeAccount(accountID As String) As Boolean
            Return accountID IsNot Nothing AndAlso (CommonShared.StringEquals(accountID, PracticeAccountID) OrElse accountID.StartsWith(PracticeAccountID & "_", StringComparison.OrdinalIgnoreCase))
        End Function

        Public Shared Overloads Function GetPracticeAccountIDShared() As String
            Return PracticeAccountID
        End Function

        ''' <summary>The ID of the practice account number index (0 is PRACTICE itself).</summary>
        Public Shared Overloads Function GetPracticeAccountIDShared(index As Integer) As String
            Return If(index <= 0, PracticeAccountID, PracticeAccountID & "_" & index)
        End Function

        Public Shared Function IsEnteringAction(a As enumOrderAction) As Boolean
            Select Case a
                Case enumOrderAction.Buy, enumOrderAction.SellShort, enumOrderAction.Buy_Open, enumOrderAction.Sell_Open
                    Return True
            End Select
            Return False
        End Function

        Public Shared Function IsShortAction(a As enumOrderAction) As Boolean
            Return a = enumOrderAction.SellShort OrElse a = enumOrderAction.Sell_Open
        End Function

        Public Shared Function IsOptionOrderAction(a As enumOrderAction) As Boolean
            Return a >= enumOrderAction.Buy_Open AndAlso a <= enumOrderAction.Sell_Close
        End Function

        ''' <summary>The side that closes a trade opened with a (an exit side stays as it is).</summary>
        Public Shared Function GetExitActionType(a As enumOrderAction) As enumOrderAction
            Select Case a
                Case enumOrderAction.Buy : Return enumOrderAction.Sell
                Case enumOrderAction.SellShort : Return enumOrderAction.Buy_to_Cover
                Case enumOrderAction.Buy_Open : Return enumOrderAction.Sell_Close
                Case enumOrderAction.Sell_Open : Return enumOrderAction.Buy_Close
                Case Else : Return a
            End Select
        End Function

        ''' <summary>The side that opens the trade a closes (an entry side stays as it is).</summary>
        Public Shared Function GetEntryActionType(a As enumOrderAction) As enumOrderAction
            Select Case a
                Case enumOrderAction.Sell, enumOrderAction.Sell_to_Cover : Return enumOrderAction.Buy
                Case enumOrderAction.Buy_to_Cover : Return enumOrderAction.SellShort
                Case enumOrderAction.Sell_Close : Return enumOrderAction.Buy_Open
                Case enumOrderAction.Buy_Close : Return enumOrderAction.Sell_Open
                Case Else : Return a
            End Select
        End Function

        ''' <summary>The opposite side: the exit of an entry, the entry of an exit.</summary>
        Public Shared Function GetReverseActionType(a As enumOrderAction) As enumOrderAction
            Return If(IsEnteringAction(a), GetExitActionType(a), GetEntryActionType(a))
        End Function

        ''' <summary>The sides of a stock order; for condition orders Sell_to_Cover as well.</summary>
        Public Shared Function GetStockOrderActionTypes(Optional c As EnumOrderActionTypeCategory = EnumOrderActionTypeCategory.Normal) As IEnumerable(Of Integer)
            Dim l As New List(Of Integer) From {enumOrderAction.Buy, enumOrderAction.Sell, enumOrderAction.SellShort, enumOrderAction.Buy_to_Cover}
            If c = EnumOrderActionTypeCategory.Condition Then l.Add(enumOrderAction.Sell_to_Cover)
            Return l
        End Function

        ''' <summary>The sides of an option order (the same for both categories).</summary>
        Public Shared Function GetOptionOrderActionTypes(Optional c As EnumOrderActionTypeCategory = EnumOrderActionTypeCategory.Normal) As IEnumerable(Of Integer)
            Return New List(Of Integer) From {enumOrderAction.Buy_Open, enumOrderAction.Sell_Open, enumOrderAction.Buy_Close, enumOrderAction.Sell_Close}
        End Function

        ''' <summary>The terms an order of price type p can take: every term for limit prices, day or GTC for stops, the day for market prices.</summary>
        Public Shared Function GetTermsPerPriceType(p As EnumPriceType) As List(Of EnumOrderTerm)
            Select Case p
                Case EnumPriceType.Market, EnumPriceType.MarketOnClose
                    Return New List(Of EnumOrderTerm) From {EnumOrderTerm.Day}
                Case EnumPriceType.Limit, EnumPriceType.Stop_Limit, EnumPriceType.StopLimit, EnumPriceType.TrailLimit, EnumPriceType.TrailStopLimit, EnumPriceType.SyntheticStopLimit
                    Return New List(Of EnumOrderTerm) From {EnumOrderTerm.Day, EnumOrderTerm.GTC, EnumOrderTerm.Good_till_Extended_Day, EnumOrderTerm.AllOrNone, EnumOrderTerm.FillOrKill, EnumOrderTerm.ImmediateOrCancel}
                Case Else
                    Return New List(Of EnumOrderTerm) From {EnumOrderTerm.Day, EnumOrderTerm.GTC}
            End Select
        End Function

        ''' <summary>All-or-none applies to limit prices whose term does not already fill all at once.</summary>
        Public Function CanAllowAllOrNone() As Boolean
            Return IsLimitPriceType() AndAlso orderTerm <> EnumOrderTerm.FillOrKill AndAlso orderTerm <> EnumOrderTerm.AllOrNone
        End Function

        ''' <summary>The price type of a leg whose trigger is a plain stop: stop limit or stop (market).</summary>
        Public Shared Function ConvertToEnumPriceType(t As EnumTriggerType) As EnumPriceType
            Select Case t
                Case EnumTriggerType.StopLimit : Return EnumPriceType.StopLimit
                Case EnumTriggerType.StopMarket : Return EnumPriceType.STOP
                Case Else : Return EnumPriceType.Limit
            End Select
        End Function

        Public Shared Function GetSharesLotsTitle(a As enumOrderAction) As String
            Return If(IsOptionOrderAction(a), "Contracts", "Shares")
        End Function

        ''' <summary>Whether the price type moves its prices with the market (trailing types).</summary>
        Public Shared Function IsVariablePriceType(p As EnumPriceType) As Boolean
            Select Case p
                Case EnumPriceType.Trailing, EnumPriceType.TrailStop, EnumPriceType.TrailLimit, EnumPriceType.TrailStopLimit, EnumPriceType.StopTouchedTrailAuto
                    Return True
            End Select
            Return False
        End Function

    End Class

End Namespace
