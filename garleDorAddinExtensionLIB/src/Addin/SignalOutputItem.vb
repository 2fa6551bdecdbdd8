Namespace Addin

    ''' <summary>
    ''' One signal: its type (buy, sell, neutral ...), the price and time it fired at and, when it
    ''' comes from a candle, that candle. The names of EnumSignalType that mean the same signal share
    ''' a value (BuySignal is Buy, Bearish is Sell ...).
    ''' </summary>
    <Serializable()> Public Class SignalOutputItem

        Public Enum EnumSignalType
            None = 0
            NOTSET = None
            NoSignal = None
            x = None
            Buy = 1
            BuySignal = Buy
            BuySignalOnly = Buy
            Bullish = Buy
            BullishSignal = Buy
            [Long] = Buy
            EnterLong = Buy
            Buy_Long_Open = Buy
            Trade_Open_Long = Buy
            Trend_Up = Buy
            Sell = 2
            SellSignal = Sell
            SellSignalOnly = Sell
            Bearish = Sell
            BearishSignal = Sell
            [Short] = Sell
            EnterShort = Sell
            Trade_Close_Short = Sell
            Neutral = 3
            Neither = Neutral
            Hold = Neutral
            Buy_Sell = 4
            Buy_and_Sell_Signal = Buy_Sell
            Both_Sell_and_Buy_Signals = Buy_Sell
            LONG_SHORT = Buy_Sell
            Condition = 5
            In_Event = 8
            Override = 6
            Invalid = 7
        End Enum

        ''' <summary>Which signals a signal add-in keeps.</summary>
        Public Enum BuySellInclusionFilter
            All = 0
            Both = All
            Buy_Only = 1
            sig_buy = Buy_Only
            Sell_Only = 2
            sig_sell = Sell_Only
        End Enum

        ''' <summary>The least a consumer needs to know of a signal.</summary>
        Public Enum EnumSignalMinimalTypes
            Flat = 0
            Buy = 1
            Sell = 2
            Entry_Order_Signal = 3
        End Enum

        Public Sub New()
        End Sub

        ''' <summary>A signal on a candle, at its close.</summary>
        Public Sub New(e As Data.HistoricalDataPoint, SignalType As EnumSignalType)
            Me.Data = e
            Me.SignalType = SignalType
            If e IsNot Nothing Then
                Me.Date = e.Date
                Me.Value = CDec(e.Close)
            End If
        End Sub

        ''' <summary>A signal at a price (field) and time.</summary>
        Public Sub New(field As Decimal, [Date] As Date, Signal As EnumSignalType)
            Me.Value = field
            Me.Date = [Date]
            Me.SignalType = Signal
        End Sub

        Public Property Value As Decimal
        Public Property [Date] As Date
        Public Property SignalType As EnumSignalType
        Public Property Data As Data.HistoricalDataPoint

        Public ReadOnly Property IsBuy As Boolean
            Get
                Return SignalType = EnumSignalType.Buy
            End Get
        End Property

        Public ReadOnly Property IsSell As Boolean
            Get
                Return SignalType = EnumSignalType.Sell
            End Get
        End Property

        ''' <summary>The candle of the signal, or, without one, a candle whose prices are all the signal's value at its time.</summary>
        Public Function ToHistoricalDataPoint() As Data.HistoricalDataPoint
            If Data IsNot Nothing Then Return Data
            Return New Data.HistoricalDataPoint With {.Date = Me.Date, .Open = Value, .High = Value, .Low = Value, .Close = Value}
        End Function

        ''' <summary>True when the filter keeps this signal.</summary>
        Public Function IsIncluded(f As BuySellInclusionFilter) As Boolean
            Select Case f
                Case BuySellInclusionFilter.Buy_Only
                    Return IsBuy
                Case BuySellInclusionFilter.Sell_Only
                    Return IsSell
                Case Else
                    Return True
            End Select
        End Function

    End Class

End Namespace
