Namespace Abstracts

    ''' <summary>
    ''' A row of an account's order list as the broker (or the practice account) reports it:
    ''' what was ordered and what executed, at what price and when.
    ''' </summary>
    <Serializable()> Public Class OrderList
        Inherits Order

        Public Property BatchID As String

        Public Sub New()
        End Sub

        ''' <summary>The row an order makes in the account's order list (a practice order as it goes to the list).</summary>
        Public Sub New(o As Order)
            If o Is Nothing Then Exit Sub
            CopyFrom(o)
            Quote = o.Quote
        End Sub

        ''' <summary>A practice row can still fill: it is neither filled, cancelled (or asked to be), rejected nor expired.</summary>
        Public Function CanAttemptExecute() As Boolean
            Return Not (IsCompletelyFilled() OrElse IsCancelled() OrElse IsCancelRequestedByAnyType() OrElse IsRejected() OrElse IsExpired())
        End Function

        ''' <summary>Profit and loss matching has used up the row's filled quantity.</summary>
        Public ReadOnly Property ProcessedQuantityComplete As Boolean
            Get
                Return ProcessedQuantity >= filledQuantity
            End Get
        End Property

        ''' <summary>
        ''' The cash q units of this fill move: paid when entering a long or covering a short
        ''' (negative), received when selling a long or entering a short (positive); price times
        ''' q times the quote's multiplier.
        ''' </summary>
        Public Function GetMarketValueBasedOnEnterExit(q As Decimal) As Decimal
            Dim m = If(Quote Is Nothing OrElse Quote.Multiplier = 0, 1D, Quote.Multiplier)
            Return executedPrice * q * m * If(IsEnteringTrade = IsLongSide(), -1D, 1D)
        End Function

        ''' <summary>The broker's order number, under which the account's order list keeps the row.</summary>
        Public ReadOnly Property orderNum As String
            Get
                Return orderId
            End Get
        End Property

        ''' <summary>The row reports an executed order (Executed, as the practice fill and the brokers set it, or OrderExecuted).</summary>
        Public ReadOnly Property processed As Boolean
            Get
                Return orderStatus = EnumOrderStatus.Executed OrElse orderStatus = EnumOrderStatus.OrderExecuted
            End Get
        End Property

        ''' <summary>The underlying symbol: the option's underlier, else the symbol.</summary>
        Public ReadOnly Property symbol_root As String
            Get
                If Quote IsNot Nothing AndAlso Not String.IsNullOrEmpty(Quote.optionUnderlier) Then Return Quote.optionUnderlier
                Return symbol
            End Get
        End Property

        ''' <summary>The option's strike, kept on the row's quote.</summary>
        Public Property strikePrice As Decimal
            Get
                Return If(Quote Is Nothing, 0D, Quote.strikePrice)
            End Get
            Set(value As Decimal)
                If Quote Is Nothing Then Quote = New Quote
                Quote.strikePrice = value
            End Set
        End Property

        ''' <summary>The option's expiration, kept on the row's quote.</summary>
        Public Property ExpirationDate As DateTime
            Get
                Return If(Quote Is Nothing, Nothing, Quote.GetExpiration)
            End Get
            Set(value As DateTime)
                If Quote Is Nothing Then Quote = New Quote
                Quote.SetExpiration(If(value = Nothing, CType(Nothing, DateTime?), value))
            End Set
        End Property

        Public Property Notes As String
        Public Property Side As EnumSide
        ''' <summary>The broker's number of the root order this row belongs to.</summary>
        Public Property associatedRootOrderId As String
        ''' <summary>The market size seen when a practice fill was last simulated (last trade and bid/ask).</summary>
        Public Property BidAskSizeReferenceLast As Decimal
        Public Property BidAskSizeReference As Decimal

        Public Property Qty As Decimal
            Get
                Return orderedQuantity
            End Get
            Set(value As Decimal)
                orderedQuantity = value
            End Set
        End Property

        Public Property ClientID As String
            Get
                Return clientOrderId
            End Get
            Set(value As String)
                clientOrderId = value
            End Set
        End Property

        Public ReadOnly Property sym As String
            Get
                Return symbol
            End Get
        End Property

        Public Property expYear As Integer
            Get
                Return If(Quote Is Nothing, 0, Quote.expirationYear)
            End Get
            Set(value As Integer)
                If Quote Is Nothing Then Quote = New Quote
                Quote.expirationYear = value
            End Set
        End Property

        Public Property expMonth As Integer
            Get
                Return If(Quote Is Nothing, 0, Quote.expirationMonth)
            End Get
            Set(value As Integer)
                If Quote Is Nothing Then Quote = New Quote
                Quote.expirationMonth = value
            End Set
        End Property

        Public Property expDay As Integer
            Get
                Return If(Quote Is Nothing, 0, Quote.expirationDay)
            End Get
            Set(value As Integer)
                If Quote Is Nothing Then Quote = New Quote
                Quote.expirationDay = value
            End Set
        End Property

        Public Property callPut As OptionChainBase.EnumchainType
            Get
                Return If(Quote Is Nothing, Nothing, Quote.OptionType)
            End Get
            Set(value As OptionChainBase.EnumchainType)
                If Quote Is Nothing Then Quote = New Quote
                Quote.OptionType = value
            End Set
        End Property

        Public Function IsOpeningTrade() As Boolean
            Return IsEnteringTrade
        End Function

        Public Function IsClosingTrade() As Boolean
            Return IsExitingTrade
        End Function

        ''' <summary>Whether the row trades a long position (buy and its sale), not a short one.</summary>
        Public Function IsLongSide() As Boolean
            Return Not IsShortAction(GetEntryActionType(orderAction))
        End Function

        ''' <summary>The same broker order of the same account.</summary>
        Public Function IsTheSameByOrderIDAndAccount(o As OrderList) As Boolean
            Return o IsNot Nothing AndAlso CommonShared.StringEquals(orderId, o.orderId) AndAlso CommonShared.StringEquals(accountID, o.accountID)
        End Function

        Public Function UniqueAccountAndSymbolID() As String
            Return accountID & "_" & symbol
        End Function

        Public Function getLastFillDate() As DateTime
            Return orderExecutedTime
        End Function

        ''' <summary>When the row shows on a chart: its execution, or its placement before that.</summary>
        Public ReadOnly Property TimeFrame As DateTime
            Get
                Return If(orderExecutedTime = Nothing, orderPlacedTime, orderExecutedTime)
            End Get
        End Property

        ''' <summary>
        ''' The position the row's fill makes, long or short by its side: its ordered quantity (the
        ''' practice fill takes the position before it writes the fill, and fills the row whole) at
        ''' the executed price.
        ''' </summary>
        Public Function ConvertToAccountPosition() As AccountPosition
            Dim p As New AccountPosition(BrokerID) With {.accountID = accountID, .Quote = Quote, .qty = orderedQuantity,
                                                        .costBasis = executedPrice * orderedQuantity * If(Quote Is Nothing OrElse Quote.Multiplier = 0, 1D, Quote.Multiplier)}
            p.SetLongShort(IsSoldShort)
            Return p
        End Function

        Public Function GetBuySellTitle() As String
            Return orderAction.ToString.Replace("_", " ")
        End Function

        ''' <summary>
        ''' The order this row reports on: its account, symbol, side, price type, prices and
        ''' quantity, and the root, robot, behaviours and alert its response follows.
        ''' </summary>
        Public Function ConvertToOrder() As Order
            Return New Order With {.accountID = accountID, .BrokerID = BrokerID, .Quote = Quote, .orderAction = orderAction,
                                   .priceType = priceType, .limitPrice = limitPrice, .stopPrice = stopPrice, .orderTerm = orderTerm,
                                   .orderedQuantity = orderedQuantity, .orderId = orderId, .clientOrderId = clientOrderId,
                                   .orderStatus = orderStatus, .executedPrice = executedPrice, .filledQuantity = filledQuantity,
                                   .orderPlacedTime = orderPlacedTime, .orderExecutedTime = orderExecutedTime, .Flag = Flag,
                                   .RootOrderGUID = RootOrderGUID, .RobotGUID = RobotGUID, .OrderOrigin = OrderOrigin,
                                   .PendingOrderBehavior = PendingOrderBehavior, .CancelledOrderBehavior = CancelledOrderBehavior,
                                   .RejectedOrderBehavior = RejectedOrderBehavior, .AlertTarget = AlertTarget, .AlertSound = AlertSound}
        End Function

    End Class

End Namespace
