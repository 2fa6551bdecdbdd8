' Stand-in for TA-Lib's candlestick pattern functions (TicTacTec.TA.Library), written for this
' project: no registry here serves TA-Lib.
Namespace TicTacTec.TA.Library

    ''' <summary>
    ''' Each pattern function writes, per bar, 100 where a bullish pattern ends on that bar, -100 where
    ''' a bearish one does, and 0 elsewhere. A body is long when it is larger than the average body of
    ''' the ten bars before it, and short when it is smaller.
    ''' </summary>
    Partial Public Class Core

        Private Const BodyAveragePeriod As Integer = 10

        ''' <summary>Morning star: a long black body, a short body gapping below it, then a white candle closing above close + penetration * that first body.</summary>
        Public Shared Function CdlMorningStar(startIdx As Integer, endIdx As Integer, inOpen As Double(), inHigh As Double(), inLow As Double(), inClose As Double(),
                                              optInPenetration As Double,
                                              <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outInteger As Integer()) As RetCode
            Return CandlePattern(startIdx, endIdx, inOpen, inHigh, inLow, inClose, optInPenetration, BodyAveragePeriod + 2, outBegIdx, outNBElement, outInteger,
                Function(i) If(IsBlack(inOpen, inClose, i - 2) AndAlso IsLongBody(inOpen, inClose, i - 2) AndAlso
                               IsShortBody(inOpen, inClose, i - 1) AndAlso Math.Max(inOpen(i - 1), inClose(i - 1)) < inClose(i - 2) AndAlso
                               IsWhite(inOpen, inClose, i) AndAlso
                               inClose(i) > inClose(i - 2) + optInPenetration * (inOpen(i - 2) - inClose(i - 2)), 100, 0))
        End Function

        ''' <summary>Evening star: a long white body, a short body gapping above it, then a black candle closing below close - penetration * that first body.</summary>
        Public Shared Function CdlEveningStar(startIdx As Integer, endIdx As Integer, inOpen As Double(), inHigh As Double(), inLow As Double(), inClose As Double(),
                                              optInPenetration As Double,
                                              <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outInteger As Integer()) As RetCode
            Return CandlePattern(startIdx, endIdx, inOpen, inHigh, inLow, inClose, optInPenetration, BodyAveragePeriod + 2, outBegIdx, outNBElement, outInteger,
                Function(i) If(IsWhite(inOpen, inClose, i - 2) AndAlso IsLongBody(inOpen, inClose, i - 2) AndAlso
                               IsShortBody(inOpen, inClose, i - 1) AndAlso Math.Min(inOpen(i - 1), inClose(i - 1)) > inClose(i - 2) AndAlso
                               IsBlack(inOpen, inClose, i) AndAlso
                               inClose(i) < inClose(i - 2) - optInPenetration * (inClose(i - 2) - inOpen(i - 2)), -100, 0))
        End Function

        ''' <summary>
        ''' Upside (downside) gap three methods: two white (black) candles with a gap between their
        ''' bodies, then a candle of the other colour opening inside the second body and closing inside
        ''' the first, which fills the gap.
        ''' </summary>
        Public Shared Function CdlXSideGap3Methods(startIdx As Integer, endIdx As Integer, inOpen As Double(), inHigh As Double(), inLow As Double(), inClose As Double(),
                                                   <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outInteger As Integer()) As RetCode
            Return CandlePattern(startIdx, endIdx, inOpen, inHigh, inLow, inClose, 0, 2, outBegIdx, outNBElement, outInteger,
                Function(i)
                    Dim o1 = inOpen(i - 2), c1 = inClose(i - 2), o2 = inOpen(i - 1), c2 = inClose(i - 1), o3 = inOpen(i), c3 = inClose(i)
                    If c1 > o1 AndAlso c2 > o2 AndAlso o2 > c1 AndAlso c3 < o3 AndAlso o3 > o2 AndAlso o3 < c2 AndAlso c3 > o1 AndAlso c3 < c1 Then Return 100
                    If c1 < o1 AndAlso c2 < o2 AndAlso o2 < c1 AndAlso c3 > o3 AndAlso o3 < o2 AndAlso o3 > c2 AndAlso c3 < o1 AndAlso c3 > c1 Then Return -100
                    Return 0
                End Function)
        End Function

        Private Shared Function CandlePattern(startIdx As Integer, endIdx As Integer, o As Double(), h As Double(), l As Double(), c As Double(),
                                              penetration As Double, lookback As Integer,
                                              ByRef outBegIdx As Integer, ByRef outNBElement As Integer, outInteger As Integer(),
                                              patternAt As Func(Of Integer, Integer)) As RetCode
            outBegIdx = 0 : outNBElement = 0
            Dim rc = CheckRange(startIdx, endIdx, o, h, l, c)
            If rc <> RetCode.Success Then Return rc
            If penetration < 0 Then Return RetCode.BadParam
            Dim first = Math.Max(startIdx, lookback)
            If first > endIdx Then Return RetCode.Success
            For i = first To endIdx
                outInteger(i - first) = patternAt(i)
            Next
            outBegIdx = first
            outNBElement = endIdx - first + 1
            Return RetCode.Success
        End Function

        Private Shared Function IsWhite(o As Double(), c As Double(), i As Integer) As Boolean
            Return c(i) > o(i)
        End Function

        Private Shared Function IsBlack(o As Double(), c As Double(), i As Integer) As Boolean
            Return c(i) < o(i)
        End Function

        Private Shared Function AverageBody(o As Double(), c As Double(), i As Integer) As Double
            Dim sum = 0.0
            For k = i - BodyAveragePeriod To i - 1
                sum += Math.Abs(c(k) - o(k))
            Next
            Return sum / BodyAveragePeriod
        End Function

        Private Shared Function IsLongBody(o As Double(), c As Double(), i As Integer) As Boolean
            Return Math.Abs(c(i) - o(i)) > AverageBody(o, c, i)
        End Function

        Private Shared Function IsShortBody(o As Double(), c As Double(), i As Integer) As Boolean
            Return Math.Abs(c(i) - o(i)) < AverageBody(o, c, i)
        End Function

    End Class

End Namespace
