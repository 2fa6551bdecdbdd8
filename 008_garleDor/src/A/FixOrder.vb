' Models an order as a BrokerXmlMessage subclass whose properties carry FixTag numbers, with
' instrument and quantity data held in nested FixInstrument and FixOrderQuantity objects. Each
' enum uses NoneSet = 999 and NotSupported = 1000 as values outside the protocol codes.
' Letter-valued codes are stored as their character codes, so 'A' is 65. filledQuantity and
' StrikePrice read through the nested objects, so both need those objects to be non-null.
Imports garleDor

Namespace Global.A
''' <summary>
''' Order message whose properties carry protocol field numbers through FixTag. Several properties are
''' aliases over one stored value, so one tag number can appear on more than one property.
''' </summary>
Friend Class FixOrder
    Inherits BrokerXmlMessage
    Sub New()
    End Sub

    <FixTag(35)> Public Property MsgType As String
    <FixTag(21)> Public Property HandInst As String = "1"
    ''' <summary>
    ''' Defaults to NoneSet (999) rather than 0, because 0 is New_0 and an unset status would
    ''' otherwise read as a new order.
    ''' </summary>
    <FixTag(39)> Public Property OrdStatus As EnumOrdStatus = EnumOrdStatus.NoneSet
    Enum EnumOrdStatus
        NoneSet = 999
        New_0 = 0
        PartiallyFilled_1 = 1
        Filled_2 = 2
        DoneForDay_3 = 3
        Canceled_4 = 4
        Replaced_5 = 5
        PendingCancel_6 = 6
        Stopped_7 = 7
        Rejected_8 = 8
        Suspended_9 = 9
        ''' <summary>
        ''' The letters A to E map to 65 to 69, the character codes of those letters.
        ''' </summary>
        PendingNew_A = 65
        Calculated_B = 66
        Expired_C = 67
        AcceptedForBidding_D = 68
        PendingReplace_E = 69
        ''' <summary>
        ''' UnderReview and NotSupported lie outside every protocol code, so they can only come from
        ''' local code.
        ''' </summary>
        UnderReview = 1001
        NotSupported = 1000
    End Enum
    ''' <summary>
    ''' Reads and writes OrdStatus but carries no FixTag, unlike Stat, which is also tagged 39.
    ''' </summary>
    Public Property orderstatus As EnumOrdStatus
        Get
            Return Me.OrdStatus
        End Get
        Set(value As EnumOrdStatus)
            Me.OrdStatus = value
        End Set
    End Property
    ''' <summary>
    ''' Writes through to OrdStatus, so setting Stat, orderstatus or OrdStatus changes all three.
    ''' </summary>
    <FixTag(39)> Public Property Stat As EnumOrdStatus
        Get
            Return Me.OrdStatus
        End Get
        Set(value As EnumOrdStatus)
            Me.OrdStatus = value
        End Set
    End Property

    <FixTag(581)> Public Property AcctTyp As String
    ''' <summary>
    ''' ClOrdID is the backing store for tag 11, and clientorderid and OrdID both read and write it.
    ''' </summary>
    <FixTag(11)> Public Property ClOrdID As String 'unique identifier for Order as assigned by the buy-side (institution, broker, intermediary etc.) (identified by the firm field (9298)). Uniqueness must be guaranteed within a single trading day. 
    <FixTag(11)> Public Property clientorderid As String
        Get
            Return Me.ClOrdID
        End Get
        Set(value As String)
            Me.ClOrdID = value
        End Set
    End Property

    ''' <summary>
    ''' OrdID is not a separate identifier: assigning it overwrites ClOrdID.
    ''' </summary>
    <FixTag(11)> Public Property OrdID As String
        Get
            Return Me.ClOrdID
        End Get
        Set(value As String)
            Me.ClOrdID = value
        End Set
    End Property

    <FixTag(1)> Public Property Account As String
    ''' <summary>
    ''' Acct is an alias over Account, so both always hold the same tag 1 value.
    ''' </summary>
    <FixTag(1)> Public Property Acct As String
        Get
            Return Me.Account
        End Get
        Set(value As String)
            Me.Account = value
        End Set
    End Property

    <FixTag(54)> Public Property Side As EnumSide = EnumSide.NoneSet
    Enum EnumSide
        NoneSet = 999
        Buy_1 = 1
        Sell_2 = 2
        BuyMinus_3 = 3
        SellPlus_4 = 4
        SellShort_5 = 5
        SellShortExempt_6 = 6
        Undisclosed_7 = 7
        Cross_8 = 8
        CrossShort_9 = 9
        CrossShortExempt_A = 65
        AsDefined_B = 66
        Opposite_C = 67
        Subscribe_D = 68
        Redeem_E = 69
        Lend_F = 70
        Borrow_G = 71

        NotSupported = 1000
    End Enum

    <FixTag(40)> Public Property OrdType As EnumOrderType = EnumOrderType.NoneSet
    <FixTag(40)> Public Property Typ As EnumOrderType
        Get
            Return Me.OrdType
        End Get
        Set(value As EnumOrderType)
            Me.OrdType = value
        End Set
    End Property

    Public Property PriceType As EnumOrderType = EnumOrderType.NoneSet
    Enum EnumPriceType
        NoneSet = 999
        FixedCabinetTradePrice_10 = 10
        VariableCabinetTradePrice_11 = 11
        ProductTicksInHalfs_13 = 13
        ProductTicksInFourths_14 = 14
        ProductTicksInEights_15 = 15
        ProductTicksInSixteenths_16 = 16
        ProductTicksInThirtySeconds_17 = 17
        ProductTicksInSixtyForths_18 = 18
        ProductTicksInOneTwentyEights_19 = 19
        Percentage_1 = 1
        PerUnit_2 = 2
        FixedAmount_3 = 3
        Discount_4 = 4
        Premium_5 = 5
        Spread_6 = 6
        TEDPrice_7 = 7
        TEDYield_8 = 8
        Yield_9 = 9

        NotSupported = 1000
    End Enum
    <FixTag(44)> Public Property Price As Decimal  'Limit Price
    <FixTag(44)> Public Property Px As Decimal
        Get
            Return Me.Price
        End Get
        Set(value As Decimal)
            Me.Price = value
        End Set
    End Property

    <FixTag(31)> Public Property LastPx As Decimal   ' Price of this execution.
    <FixTag(31)> Public Property ExecutedPrice As Decimal
        Get
            Return Me.LastPx
        End Get
        Set(value As Decimal)
            Me.LastPx = value
        End Set
    End Property
    <FixTag(99)> Public Property StopPx As Decimal ' stopPrice
    ''' <summary>
    ''' Forwards to Instrument.StrkPx and throws NullReferenceException if Instrument has been set
    ''' to Nothing.
    ''' </summary>
    <FixTag(202)> Public Property StrikePrice As Decimal
        Get
            Return Me.Instrument.StrkPx
        End Get
        Set(value As Decimal)
            Me.Instrument.StrkPx = value
        End Set
    End Property '	Strike Price associated with an option contract.
    <FixTag(59)> Public Property TimeInForce As EnumOrderTerm = EnumOrderTerm.NoneSet
    Enum EnumOrderTerm
        NoneSet = 999
        Day_0 = 0
        GoodTillCancel_1 = 1
        AtTheOpening_2 = 2
        ImmediateOrCancel_3 = 3
        FillOrKill_4 = 4
        GoodTillCrossing_5 = 5
        GoodTillDate_6 = 6
        AtTheClose_7 = 7
        GoodThroughCrossing_8 = 8
        AtCrossing_9 = 9
        NotSupported_1000 = 1000
    End Enum

    <FixTag(100)> Public Property ExecDestination As String = "MBTX"

    <FixTag(553)> Public Property Username As String
    ''' <summary>
    ''' The default is computed when each instance is created and is formatted with the current
    ''' culture by Date.ToString.
    ''' </summary>
    <FixTag(60)> Public Property TransactTime As String = Date.UtcNow.ToString ' time stamp
    ''' <summary>
    ''' TrdDt is an alias for TransactTime and returns the same string.
    ''' </summary>
    <FixTag(60)> Public Property TrdDt As String
        Get
            Return Me.TransactTime
        End Get
        Set(value As String)
            Me.TransactTime = value
        End Set
    End Property
    ''' <summary>
    ''' Also aliases TransactTime, so tags 52 and 60 always carry the same string, and setting
    ''' SendingTime replaces TransactTime.
    ''' </summary>
    <FixTag(52)> Public Property SendingTime As String
        Get
            Return Me.TransactTime
        End Get
        Set(value As String)
            Me.TransactTime = value
        End Set
    End Property

    ''' <summary>
    ''' Both nested objects are created up front so that StrikePrice and filledQuantity can
    ''' dereference them on a new order.
    ''' </summary>
    Public Property Instrument As FixInstrument = New FixInstrument
    Public Property OrderQty As FixOrderQuantity = New FixOrderQuantity
    <FixTag(77)> Public Property PositionEffect As EnumPositionEffect = EnumPositionEffect.NoneSet
    Enum EnumPositionEffect 	'Determines whether an order for a derivative results in increasing or closing an open position.
        NoneSet = 999
        Close_C = 67
        Default_D = 68
        FIFO_F = 70
        CloseButNotifyOnOpen_N = 78
        Open_O = 79
        Rolled_R = 82

        NotSupported = 1000
    End Enum
    Public Property Mult As Decimal
    Public Property LeavesQty As Integer
    ''' <summary>
    ''' Computed on every read as ordered minus remaining. For example, Quantity 100 and LeavesQty
    ''' 30 give 70. LeavesQty starts at 0, so the whole quantity counts as filled until LeavesQty is
    ''' set.
    ''' </summary>
    Public ReadOnly Property filledQuantity() As Integer
        Get
            Return Me.OrderQty.Quantity - Me.LeavesQty
        End Get
    End Property
    ''' <summary>
    ''' Letter codes run from 'A' = 65 to 'Q' = 81, with no members for 78 and 79.
    ''' </summary>
    Enum EnumOrderType
        NoneSet = 999

        Market_1 = 1

        Limit_2 = 2

        Stop_3 = 3
        StopLimit_4 = 4

        MarketOnClose_5 = 5
        WithOrWithout_6 = 6
        LimitOrBetter_7 = 7
        LimitWithOrWithout_8 = 8
        OnBasis_9 = 9

        OnClose_A = 65
        LimitOnClose_B = 66
        ForexMarket_C = 67
        PreviouslyQuoted_D = 68
        PreviouslyIndicated_E = 69
        ForexLimit_F = 70
        ForexSwap_G = 71
        ForexPreviouslyQuoted_H = 72
        Funari_I = 73
        MarketIfTouched_J = 74
        MarketWithLeftOverAsLimit_K = 75
        PreviousFundValuationPoint_L = 76
        NextFundValuationPoint_M = 77


        Pegged_P = 80


        CounterOrderSelection_Q = 81


        NotSupported = 1000
    End Enum
End Class

''' <summary>
''' Holds tag 38 in its own message object. Qty is an alias over Quantity.
''' </summary>
Friend Class FixOrderQuantity
    Inherits BrokerXmlMessage
    <FixTag(38)>
    Public Property Quantity As Integer
    <FixTag(38)>
    Public Property Qty As Integer
        Get
            Return Me.Quantity
        End Get
        Set(value As Integer)
            Me.Quantity = Value
        End Set
    End Property

    Public Sub New()
    End Sub

End Class
End Namespace
