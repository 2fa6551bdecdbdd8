Namespace Data

    ''' <summary>
    ''' One bar (candle) of a price chart: its time, open, high, low, close and volume, with the
    ''' candle measures (body, tails, size) and the price points the add-ins compare against.
    ''' </summary>
    <Serializable()> Public Class HistoricalDataPoint
        Inherits Abstracts.BaseAbstract

        Public Enum EnumPricePointType
            Close
            BodyMidPoint
            High
            BodyHigh
            BodyLow
            MidPoint
            Low
            Typical
            Median
            HighLow
            Open
            Average_Price
            UnknownPeakType
            CandleSegment
            UpperResistanceLine
            LowerSupport
            Close_Price = Close
            Current = Close
            lastTrade = Close
            UpperResistance = UpperResistanceLine
        End Enum

        Public Enum EnumTrueRangeType
            ''' <summary>Wilder's true range: the largest of high-low, |high-previous close| and |previous close-low|.</summary>
            CH_minus_PL__CH_minus_PC__PC_minus_PL_
            ''' <summary>The move of the closing price from the previous bar.</summary>
            ClosingPrice
            ''' <summary>The bar's own range, high minus low.</summary>
            Peaks
            ''' <summary>The largest of the measures above.</summary>
            Best_Of_All
            ''' <summary>The bar's body, |close - open|.</summary>
            Custom
            ''' <summary>The range from the previous close to this bar's farthest extreme.</summary>
            CW1
            Standard = CH_minus_PL__CH_minus_PC__PC_minus_PL_
            StandardATR = CH_minus_PL__CH_minus_PC__PC_minus_PL_
        End Enum

        Public Enum EnumHistoricalDatapointFields
            [Date]
            Open
            High
            Low
            Close
            Volume
        End Enum

        Public Enum EnumCustomPercentagePricePointType
            ''' <summary>0 is the low, 1 the high.</summary>
            Full_Bar
            ''' <summary>0 is the body's low, 1 the body's high.</summary>
            Body
        End Enum

        Public Property [Date] As DateTime
        Public Property Open As Double
        Public Property High As Double
        Public Property Low As Double
        Public Property Close As Double
        Public Property Volume As Long

        ''' <summary>The bar's value as one number (its close).</summary>
        Public ReadOnly Property Value As Double
            Get
                Return Close
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New([Date] As DateTime, Open As Double, High As Double, Low As Double, Close As Double, Volume As Long)
            Me.Date = [Date]
            Me.Open = Open
            Me.High = High
            Me.Low = Low
            Me.Close = Close
            Me.Volume = Volume
        End Sub

        Public Sub New(Open As Double, High As Double, Low As Double, Close As Double, Volume As Long, [Date] As DateTime)
            Me.New([Date], Open, High, Low, Close, Volume)
        End Sub

        Public Function IsBullish() As Boolean
            Return Close > Open
        End Function

        Public Function IsBearish() As Boolean
            Return Close < Open
        End Function

        Public Function IsNeutral() As Boolean
            Return Close = Open
        End Function

        ''' <summary>
        ''' The bar's net move, close - open: above 0 for a rise, below 0 for a fall; as a percentage
        ''' of the open when AsPercentage is set (0 for a bar without an open).
        ''' </summary>
        Public Function Price_Net(AsPercentage As Boolean) As Double
            If Not AsPercentage Then Return Close - Open
            If Open = 0 Then Return 0
            Return (Close - Open) / Open * 100
        End Function

        ''' <summary>The size of the body, |close - open|.</summary>
        Public ReadOnly Property BodySize As Double
            Get
                Return Math.Abs(Close - Open)
            End Get
        End Property

        ''' <summary>The size of the whole bar, high - low.</summary>
        Public ReadOnly Property FullSize As Double
            Get
                Return High - Low
            End Get
        End Property

        ''' <summary>The upper wick: from the top of the body to the high.</summary>
        Public ReadOnly Property TopTail As Double
            Get
                Return High - Math.Max(Open, Close)
            End Get
        End Property

        ''' <summary>The lower wick: from the low to the bottom of the body.</summary>
        Public ReadOnly Property BottomTail As Double
            Get
                Return Math.Min(Open, Close) - Low
            End Get
        End Property

        Public Function GetPricePointValue(e As EnumPricePointType) As Double
            Select Case e
                Case EnumPricePointType.Open : Return Open
                Case EnumPricePointType.High, EnumPricePointType.UpperResistanceLine : Return High
                Case EnumPricePointType.Low, EnumPricePointType.LowerSupport : Return Low
                Case EnumPricePointType.BodyHigh : Return Math.Max(Open, Close)
                Case EnumPricePointType.BodyLow : Return Math.Min(Open, Close)
                Case EnumPricePointType.BodyMidPoint : Return (Open + Close) / 2
                Case EnumPricePointType.MidPoint, EnumPricePointType.Median, EnumPricePointType.HighLow : Return (High + Low) / 2
                Case EnumPricePointType.Typical : Return (High + Low + Close) / 3
                Case EnumPricePointType.Average_Price : Return (Open + High + Low + Close) / 4
                Case Else : Return Close
            End Select
        End Function

        ''' <summary>
        ''' The price at a share of the bar (0 = bottom, 1 = top) of the whole bar or of its body.
        ''' </summary>
        Public Function GetBarPercentage(e As EnumCustomPercentagePricePointType, Percentage As Decimal) As Double
            If e = EnumCustomPercentagePricePointType.Body Then
                Return Math.Min(Open, Close) + BodySize * Percentage
            End If
            Return Low + FullSize * Percentage
        End Function

        ''' <summary>The true range of this bar against the previous one (Nothing: the bar's own range).</summary>
        Public Function GetTrueRange(Previous As HistoricalDataPoint, e As EnumTrueRangeType) As Double
            Dim range = FullSize
            If Previous Is Nothing Then
                If e = EnumTrueRangeType.Custom Then Return BodySize
                If e = EnumTrueRangeType.ClosingPrice Then Return 0
                Return range
            End If
            Dim pc = Previous.Close
            Dim wilder = Math.Max(range, Math.Max(Math.Abs(High - pc), Math.Abs(pc - Low)))
            Select Case e
                Case EnumTrueRangeType.ClosingPrice : Return Math.Abs(Close - pc)
                Case EnumTrueRangeType.Peaks : Return range
                Case EnumTrueRangeType.Custom : Return BodySize
                Case EnumTrueRangeType.CW1 : Return Math.Max(Math.Abs(High - pc), Math.Abs(pc - Low))
                Case EnumTrueRangeType.Best_Of_All : Return Math.Max(wilder, Math.Max(Math.Abs(Close - pc), BodySize))
                Case Else : Return wilder
            End Select
        End Function

        Private Shared Function Compare(v As Double, Percentage As Decimal, o As Abstracts.CommonShared.EnumOperatorTypes, Optional Percentage2 As Decimal = 0D) As Boolean
            Return Abstracts.CommonShared.CompareValues(CDec(v), o, Percentage, Percentage2)
        End Function

        ''' <summary>Whether the body's share of the bar (0.4 = 40 %) compares to Percentage.</summary>
        Public Function HasBodyPercentage(Percentage As Decimal, o As Abstracts.CommonShared.EnumOperatorTypes) As Boolean
            Return Compare(ShareOfBar(BodySize), Percentage, o)
        End Function

        ''' <summary>Whether the body's share of the bar compares to two bounds (Between: 0.01, 0.4).</summary>
        Public Function HasBodyPercentage(Percentage1 As Decimal, Percentage2 As Decimal, o As Abstracts.CommonShared.EnumOperatorTypes) As Boolean
            Return Compare(ShareOfBar(BodySize), Percentage1, o, Percentage2)
        End Function

        Public Function HasTopTailPercentage(Percentage As Decimal, o As Abstracts.CommonShared.EnumOperatorTypes) As Boolean
            Return Compare(ShareOfBar(TopTail), Percentage, o)
        End Function

        Public Function HasBottomTailPercentage(Percentage As Decimal, o As Abstracts.CommonShared.EnumOperatorTypes) As Boolean
            Return Compare(ShareOfBar(BottomTail), Percentage, o)
        End Function

        Private Function ShareOfBar(v As Double) As Double
            If FullSize = 0 Then Return 0
            Return v / FullSize
        End Function

        ''' <summary>The bar as a point: X is its time (MarketMath.DateToValue), Y its close.</summary>
        Public Function Coord() As CorrdPoint
            Return New CorrdPoint(Abstracts.MarketMath.DateToValue([Date]), CDec(Close))
        End Function

    End Class

End Namespace
