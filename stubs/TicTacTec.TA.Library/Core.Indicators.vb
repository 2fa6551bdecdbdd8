' Stand-in for TA-Lib's price, volume and range indicators (TicTacTec.TA.Library), written for this
' project: no registry here serves TA-Lib.
Namespace TicTacTec.TA.Library

    Partial Public Class Core

        ''' <summary>
        ''' Chaikin accumulation/distribution line: the running sum, from startIdx, of each bar's
        ''' volume times ((close - low) - (high - close)) / (high - low); a bar with no range adds 0.
        ''' </summary>
        Public Shared Function Ad(startIdx As Integer, endIdx As Integer, inHigh As Double(), inLow As Double(), inClose As Double(), inVolume As Double(),
                                  <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            outBegIdx = 0 : outNBElement = 0
            Dim rc = CheckRange(startIdx, endIdx, inHigh, inLow, inClose, inVolume)
            If rc <> RetCode.Success Then Return rc
            Pack(AccumulationDistribution(startIdx, endIdx, inHigh, inLow, inClose, inVolume), startIdx, startIdx, endIdx, outBegIdx, outNBElement, outReal)
            Return RetCode.Success
        End Function

        ''' <summary>Chaikin oscillator: the fast minus the slow exponential average of the A/D line.</summary>
        Public Shared Function AdOsc(startIdx As Integer, endIdx As Integer, inHigh As Double(), inLow As Double(), inClose As Double(), inVolume As Double(),
                                     optInFastPeriod As Integer, optInSlowPeriod As Integer,
                                     <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            outBegIdx = 0 : outNBElement = 0
            Dim rc = CheckRange(startIdx, endIdx, inHigh, inLow, inClose, inVolume)
            If rc <> RetCode.Success Then Return rc
            If optInFastPeriod < 2 OrElse optInSlowPeriod < 2 Then Return RetCode.BadParam
            Dim lookback = Math.Max(optInFastPeriod, optInSlowPeriod) - 1
            Dim first = FirstRead(startIdx, lookback)
            Dim line = AccumulationDistribution(first, endIdx, inHigh, inLow, inClose, inVolume)
            Dim fast = ExponentialAverage(line, first, endIdx, optInFastPeriod)
            Dim slow = ExponentialAverage(line, first, endIdx, optInSlowPeriod)
            Pack(Combine(endIdx, {1, -1}, fast, slow), first + lookback, startIdx, endIdx, outBegIdx, outNBElement, outReal)
            Return RetCode.Success
        End Function

        Private Shared Function AccumulationDistribution(first As Integer, last As Integer, h As Double(), l As Double(), c As Double(), v As Double()) As Double()
            Dim r(last) As Double
            Dim sum = 0.0
            For i = first To last
                Dim range = h(i) - l(i)
                If range > 0 Then sum += ((c(i) - l(i)) - (h(i) - c(i))) / range * v(i)
                r(i) = sum
            Next
            Return r
        End Function

        ''' <summary>On-balance volume: from the first bar's volume, add the volume on an up close, subtract it on a down close.</summary>
        Public Shared Function Obv(startIdx As Integer, endIdx As Integer, inReal As Double(), inVolume As Double(),
                                   <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            outBegIdx = 0 : outNBElement = 0
            Dim rc = CheckRange(startIdx, endIdx, inReal, inVolume)
            If rc <> RetCode.Success Then Return rc
            Dim r(endIdx) As Double
            r(startIdx) = inVolume(startIdx)
            For i = startIdx + 1 To endIdx
                r(i) = r(i - 1) + Math.Sign(inReal(i) - inReal(i - 1)) * inVolume(i)
            Next
            Pack(r, startIdx, startIdx, endIdx, outBegIdx, outNBElement, outReal)
            Return RetCode.Success
        End Function

        ''' <summary>Balance of power: (close - open) / (high - low), 0 for a bar with no range.</summary>
        Public Shared Function Bop(startIdx As Integer, endIdx As Integer, inOpen As Double(), inHigh As Double(), inLow As Double(), inClose As Double(),
                                   <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            outBegIdx = 0 : outNBElement = 0
            Dim rc = CheckRange(startIdx, endIdx, inOpen, inHigh, inLow, inClose)
            If rc <> RetCode.Success Then Return rc
            Dim r(endIdx) As Double
            For i = startIdx To endIdx
                Dim range = inHigh(i) - inLow(i)
                r(i) = If(range > 0, (inClose(i) - inOpen(i)) / range, 0)
            Next
            Pack(r, startIdx, startIdx, endIdx, outBegIdx, outNBElement, outReal)
            Return RetCode.Success
        End Function

        ''' <summary>
        ''' Williams %R: -100 * (highest high - close) / (highest high - lowest low) over the last
        ''' optInTimePeriod bars; 0 when the window has no range.
        ''' </summary>
        Public Shared Function WillR(startIdx As Integer, endIdx As Integer, inHigh As Double(), inLow As Double(), inClose As Double(), optInTimePeriod As Integer,
                                     <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            outBegIdx = 0 : outNBElement = 0
            Dim rc = CheckRange(startIdx, endIdx, inHigh, inLow, inClose)
            If rc <> RetCode.Success Then Return rc
            Dim p = optInTimePeriod
            If p < 2 Then Return RetCode.BadParam
            Dim first = FirstRead(startIdx, p - 1)
            Dim r(endIdx) As Double
            For i = first + p - 1 To endIdx
                Dim hh = Double.MinValue, ll = Double.MaxValue
                For k = i - p + 1 To i
                    hh = Math.Max(hh, inHigh(k))
                    ll = Math.Min(ll, inLow(k))
                Next
                r(i) = If(hh > ll, -100 * (hh - inClose(i)) / (hh - ll), 0)
            Next
            Pack(r, first + p - 1, startIdx, endIdx, outBegIdx, outNBElement, outReal)
            Return RetCode.Success
        End Function

        ''' <summary>
        ''' Wilder's average true range: the true range is the largest of high - low and the distances
        ''' of high and low from the previous close; the first value averages optInTimePeriod of them,
        ''' each next one is (previous * (period - 1) + true range) / period.
        ''' </summary>
        Public Shared Function Atr(startIdx As Integer, endIdx As Integer, inHigh As Double(), inLow As Double(), inClose As Double(), optInTimePeriod As Integer,
                                   <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            outBegIdx = 0 : outNBElement = 0
            Dim rc = CheckRange(startIdx, endIdx, inHigh, inLow, inClose)
            If rc <> RetCode.Success Then Return rc
            Dim p = optInTimePeriod
            If p < 1 Then Return RetCode.BadParam
            Dim first = FirstRead(startIdx, p)
            Dim r(Math.Max(endIdx, first + p)) As Double
            For i = first + 1 To endIdx
                Dim tr = Math.Max(inHigh(i) - inLow(i), Math.Max(Math.Abs(inHigh(i) - inClose(i - 1)), Math.Abs(inLow(i) - inClose(i - 1))))
                If i < first + p Then
                    r(first + p) += tr / p
                ElseIf i = first + p Then
                    r(i) += tr / p
                Else
                    r(i) = (r(i - 1) * (p - 1) + tr) / p
                End If
            Next
            Pack(r, first + p, startIdx, endIdx, outBegIdx, outNBElement, outReal)
            Return RetCode.Success
        End Function

        ''' <summary>
        ''' Aroon: over the last optInTimePeriod + 1 bars, up = 100 * (period - bars since the highest
        ''' high) / period and down the same for the lowest low; the latest of equal extremes counts.
        ''' </summary>
        Public Shared Function Aroon(startIdx As Integer, endIdx As Integer, inHigh As Double(), inLow As Double(), optInTimePeriod As Integer,
                                     <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outAroonDown As Double(), outAroonUp As Double()) As RetCode
            outBegIdx = 0 : outNBElement = 0
            Dim rc = CheckRange(startIdx, endIdx, inHigh, inLow)
            If rc <> RetCode.Success Then Return rc
            Dim p = optInTimePeriod
            If p < 2 Then Return RetCode.BadParam
            Dim first = FirstRead(startIdx, p)
            Dim up(endIdx) As Double, down(endIdx) As Double
            For i = first + p To endIdx
                Dim highAt = i - p, lowAt = i - p
                For k = i - p To i
                    If inHigh(k) >= inHigh(highAt) Then highAt = k
                    If inLow(k) <= inLow(lowAt) Then lowAt = k
                Next
                up(i) = 100.0 * (p - (i - highAt)) / p
                down(i) = 100.0 * (p - (i - lowAt)) / p
            Next
            Pack(up, first + p, startIdx, endIdx, outBegIdx, outNBElement, outAroonUp)
            Pack(down, first + p, startIdx, endIdx, outBegIdx, outNBElement, outAroonDown)
            Return RetCode.Success
        End Function

        ''' <summary>
        ''' Bollinger bands: the middle band is the chosen moving average of the period; the upper and
        ''' lower bands lie optInNbDevUp and optInNbDevDn population standard deviations of the last
        ''' period values above and below it.
        ''' </summary>
        Public Shared Function Bbands(startIdx As Integer, endIdx As Integer, inReal As Double(), optInTimePeriod As Integer,
                                      optInNbDevUp As Double, optInNbDevDn As Double, optInMAType As MAType,
                                      <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer,
                                      outRealUpperBand As Double(), outRealMiddleBand As Double(), outRealLowerBand As Double()) As RetCode
            outBegIdx = 0 : outNBElement = 0
            Dim rc = CheckRange(startIdx, endIdx, inReal)
            If rc <> RetCode.Success Then Return rc
            Dim p = optInTimePeriod
            If p < 2 Then Return RetCode.BadParam
            Dim lookback = MovingAverageLookback(optInMAType, p)
            If lookback < 0 Then Return RetCode.NotSupported
            Dim first = FirstRead(startIdx, lookback)
            Dim middle = MovingAverage(optInMAType, inReal, first, endIdx, p)
            Dim deviation(endIdx) As Double
            Dim sum = 0.0, sumSquares = 0.0
            For i = first To endIdx
                sum += inReal(i) : sumSquares += inReal(i) ^ 2
                If i - p >= first Then sum -= inReal(i - p) : sumSquares -= inReal(i - p) ^ 2
                If i >= first + p - 1 Then deviation(i) = Math.Sqrt(Math.Max(0, sumSquares / p - (sum / p) ^ 2))
            Next
            Dim upper = New Double(endIdx) {}, lower = New Double(endIdx) {}
            For i = first + lookback To endIdx
                upper(i) = middle(i) + optInNbDevUp * deviation(i)
                lower(i) = middle(i) - optInNbDevDn * deviation(i)
            Next
            Pack(upper, first + lookback, startIdx, endIdx, outBegIdx, outNBElement, outRealUpperBand)
            Pack(middle, first + lookback, startIdx, endIdx, outBegIdx, outNBElement, outRealMiddleBand)
            Pack(lower, first + lookback, startIdx, endIdx, outBegIdx, outNBElement, outRealLowerBand)
            Return RetCode.Success
        End Function

    End Class

End Namespace
