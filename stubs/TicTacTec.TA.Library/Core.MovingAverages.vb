' Stand-in for TA-Lib's moving averages and time series forecast (TicTacTec.TA.Library), written for
' this project: no registry here serves TA-Lib.
Namespace TicTacTec.TA.Library

    Partial Public Class Core

        Public Shared Function Sma(startIdx As Integer, endIdx As Integer, inReal As Double(), optInTimePeriod As Integer,
                                   <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            Return SingleSeries(startIdx, endIdx, inReal, optInTimePeriod, MAType.Sma, outBegIdx, outNBElement, outReal)
        End Function

        Public Shared Function Ema(startIdx As Integer, endIdx As Integer, inReal As Double(), optInTimePeriod As Integer,
                                   <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            Return SingleSeries(startIdx, endIdx, inReal, optInTimePeriod, MAType.Ema, outBegIdx, outNBElement, outReal)
        End Function

        Public Shared Function Wma(startIdx As Integer, endIdx As Integer, inReal As Double(), optInTimePeriod As Integer,
                                   <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            Return SingleSeries(startIdx, endIdx, inReal, optInTimePeriod, MAType.Wma, outBegIdx, outNBElement, outReal)
        End Function

        Public Shared Function Dema(startIdx As Integer, endIdx As Integer, inReal As Double(), optInTimePeriod As Integer,
                                    <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            Return SingleSeries(startIdx, endIdx, inReal, optInTimePeriod, MAType.Dema, outBegIdx, outNBElement, outReal)
        End Function

        Public Shared Function Kama(startIdx As Integer, endIdx As Integer, inReal As Double(), optInTimePeriod As Integer,
                                    <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            Return SingleSeries(startIdx, endIdx, inReal, optInTimePeriod, MAType.Kama, outBegIdx, outNBElement, outReal)
        End Function

        ''' <summary>
        ''' Time series forecast: the least-squares line through the last optInTimePeriod values,
        ''' carried one bar ahead.
        ''' </summary>
        Public Shared Function Tsf(startIdx As Integer, endIdx As Integer, inReal As Double(), optInTimePeriod As Integer,
                                   <Out> ByRef outBegIdx As Integer, <Out> ByRef outNBElement As Integer, outReal As Double()) As RetCode
            outBegIdx = 0 : outNBElement = 0
            Dim rc = CheckRange(startIdx, endIdx, inReal)
            If rc <> RetCode.Success Then Return rc
            Dim p = optInTimePeriod
            ' As in SingleSeries, Integer.MinValue is refused here, whereas TA-Lib substitutes its
            ' default period for it, and no upper limit of 100000 is checked.
            If p < 2 Then Return RetCode.BadParam
            Dim first = FirstRead(startIdx, p - 1)
            Dim r(endIdx) As Double
            Dim sumX = p * (p - 1) / 2.0
            Dim sumXX = (p - 1) * p * (2 * p - 1) / 6.0
            For i = first + p - 1 To endIdx
                Dim sumY = 0.0, sumXY = 0.0
                For k = 0 To p - 1
                    sumY += inReal(i - p + 1 + k)
                    sumXY += k * inReal(i - p + 1 + k)
                Next
                Dim slope = (p * sumXY - sumX * sumY) / (p * sumXX - sumX * sumX)
                r(i) = (sumY - slope * sumX) / p + slope * p
            Next
            Pack(r, first + p - 1, startIdx, endIdx, outBegIdx, outNBElement, outReal)
            Return RetCode.Success
        End Function

        Private Shared Function SingleSeries(startIdx As Integer, endIdx As Integer, inReal As Double(), p As Integer, kind As MAType,
                                             ByRef outBegIdx As Integer, ByRef outNBElement As Integer, outReal As Double()) As RetCode
            outBegIdx = 0 : outNBElement = 0
            Dim rc = CheckRange(startIdx, endIdx, inReal)
            If rc <> RetCode.Success Then Return rc
            ' Unlike TA-Lib, which reads Integer.MinValue as a request for its default period and
            ' returns BadParam for a period above 100000, this stub refuses every period below 2,
            ' Integer.MinValue included, and accepts any larger period.
            If p < 2 Then Return RetCode.BadParam
            ' TA-Lib adds its settable unstable period to the lookback of the exponential and
            ' adaptive kinds; this stub has no such setting, so its lookbacks and first outputs
            ' agree with TA-Lib only while that period is left at zero, its default.
            Dim lookback = MovingAverageLookback(kind, p)
            If lookback < 0 Then Return RetCode.NotSupported
            Dim first = FirstRead(startIdx, lookback)
            Pack(MovingAverage(kind, inReal, first, endIdx, p), first + lookback, startIdx, endIdx, outBegIdx, outNBElement, outReal)
            Return RetCode.Success
        End Function

        ''' <summary>Bars an average of the kind needs before its first value; -1 for a kind not computed here.</summary>
        Private Shared Function MovingAverageLookback(kind As MAType, p As Integer) As Integer
            Select Case kind
                Case MAType.Sma, MAType.Wma, MAType.Ema, MAType.Trima : Return p - 1
                Case MAType.Dema : Return 2 * (p - 1)
                Case MAType.Tema : Return 3 * (p - 1)
                Case MAType.T3 : Return 6 * (p - 1)
                Case MAType.Kama : Return p
                Case MAType.Mama : Return MamaWarmUp
                Case Else : Return -1
            End Select
        End Function

        ''' <summary>
        ''' The average of x over the bars first to last, reading nothing before first; the result is
        ''' indexed like x and valid from first + its lookback.
        ''' </summary>
        Private Shared Function MovingAverage(kind As MAType, x As Double(), first As Integer, last As Integer, p As Integer) As Double()
            Select Case kind
                Case MAType.Sma : Return SimpleAverage(x, first, last, p)
                Case MAType.Ema : Return ExponentialAverage(x, first, last, p)
                Case MAType.Wma
                    Dim r(last) As Double
                    Dim weights = p * (p + 1) / 2.0
                    For i = first + p - 1 To last
                        Dim s = 0.0
                        For k = 1 To p
                            s += k * x(i - p + k)
                        Next
                        r(i) = s / weights
                    Next
                    Return r
                Case MAType.Dema
                    Dim e1 = ExponentialAverage(x, first, last, p)
                    Dim e2 = ExponentialAverage(e1, first + p - 1, last, p)
                    Return Combine(last, {2, -1}, e1, e2)
                Case MAType.Tema
                    Dim e1 = ExponentialAverage(x, first, last, p)
                    Dim e2 = ExponentialAverage(e1, first + p - 1, last, p)
                    Dim e3 = ExponentialAverage(e2, first + 2 * (p - 1), last, p)
                    Return Combine(last, {3, -3, 1}, e1, e2, e3)
                Case MAType.Trima
                    ' A simple average of a simple average; the two lengths add up to p + 1.
                    Dim n1 = If(p Mod 2 = 1, (p + 1) \ 2, p \ 2)
                    Dim n2 = p + 1 - n1
                    Return SimpleAverage(SimpleAverage(x, first, last, n1), first + n1 - 1, last, n2)
                Case MAType.Kama
                    ' Kaufman: the efficiency ratio of the last p changes sets the smoothing between
                    ' the constants of a 2- and a 30-bar average.
                    Dim r(last) As Double
                    Dim fast = 2 / 3.0, slow = 2 / 31.0
                    If first + p - 1 <= last Then r(first + p - 1) = x(first + p - 1)
                    For i = first + p To last
                        Dim volatility = 0.0
                        For k = i - p + 1 To i
                            volatility += Math.Abs(x(k) - x(k - 1))
                        Next
                        Dim efficiency = If(volatility = 0, 0, Math.Abs(x(i) - x(i - p)) / volatility)
                        Dim smoothing = (efficiency * (fast - slow) + slow) ^ 2
                        r(i) = r(i - 1) + smoothing * (x(i) - r(i - 1))
                    Next
                    Return r
                Case MAType.Mama : Return MesaAdaptiveAverage(x, first, last)
                Case Else
                    ' Tillson's T3: three generalized double averages with volume factor 0.7,
                    ' written as six chained exponential averages.
                    Dim v = 0.7
                    Dim e = New Double(6)() {}
                    e(0) = x
                    For k = 1 To 6
                        e(k) = ExponentialAverage(e(k - 1), first + (k - 1) * (p - 1), last, p)
                    Next
                    Return Combine(last, {-v ^ 3, 3 * v ^ 2 + 3 * v ^ 3, -6 * v ^ 2 - 3 * v - 3 * v ^ 3, 1 + 3 * v + v ^ 3 + 3 * v ^ 2},
                                   e(6), e(5), e(4), e(3))
            End Select
        End Function

        ''' <summary>Bars MAMA runs before its values are given out, while its cycle measure settles.</summary>
        Private Const MamaWarmUp As Integer = 32

        ''' <summary>
        ''' Ehlers' MESA adaptive moving average (fast limit 0.5, slow limit 0.05; the period does not
        ''' enter): a Hilbert transform of the smoothed price measures the cycle period and phase, and
        ''' the rate of change of the phase sets the smoothing of an exponential average.
        ''' </summary>
        Private Shared Function MesaAdaptiveAverage(x As Double(), first As Integer, last As Integer) As Double()
            Dim fastLimit = 0.5, slowLimit = 0.05
            Dim n = last + 1
            Dim smooth(n) As Double, detrender(n) As Double, q1(n) As Double, i1(n) As Double, i2(n) As Double, q2(n) As Double
            Dim re(n) As Double, im(n) As Double, period(n) As Double, phase(n) As Double, mama(n) As Double
            ' A value before the first bar read counts as 0.
            Dim at = Function(a As Double(), i As Integer) If(i >= first, a(i), 0.0)
            Dim hilbert = Function(a As Double(), i As Integer) (0.0962 * at(a, i) + 0.5769 * at(a, i - 2) - 0.5769 * at(a, i - 4) - 0.0962 * at(a, i - 6)) * (0.075 * at(period, i - 1) + 0.54)
            Const degrees = 180 / Math.PI
            For i = first To last
                smooth(i) = (4 * x(i) + 3 * at(x, i - 1) + 2 * at(x, i - 2) + at(x, i - 3)) / 10
                detrender(i) = hilbert(smooth, i)
                q1(i) = hilbert(detrender, i)
                i1(i) = at(detrender, i - 3)
                Dim jI = hilbert(i1, i), jQ = hilbert(q1, i)
                i2(i) = 0.2 * (i1(i) - jQ) + 0.8 * at(i2, i - 1)
                q2(i) = 0.2 * (q1(i) + jI) + 0.8 * at(q2, i - 1)
                re(i) = 0.2 * (i2(i) * at(i2, i - 1) + q2(i) * at(q2, i - 1)) + 0.8 * at(re, i - 1)
                im(i) = 0.2 * (i2(i) * at(q2, i - 1) - q2(i) * at(i2, i - 1)) + 0.8 * at(im, i - 1)
                Dim previous = at(period, i - 1)
                Dim p = previous
                If im(i) <> 0 AndAlso re(i) <> 0 Then p = 360 / (Math.Atan(im(i) / re(i)) * degrees)
                p = Math.Max(Math.Min(p, 1.5 * previous), 0.67 * previous)
                p = Math.Max(Math.Min(p, 50), 6)
                period(i) = 0.2 * p + 0.8 * previous
                phase(i) = If(i1(i) <> 0, Math.Atan(q1(i) / i1(i)) * degrees, at(phase, i - 1))
                Dim alpha = Math.Max(fastLimit / Math.Max(at(phase, i - 1) - phase(i), 1), slowLimit)
                mama(i) = If(i = first, x(i), alpha * x(i) + (1 - alpha) * mama(i - 1))
            Next
            Return mama
        End Function

        Private Shared Function SimpleAverage(x As Double(), first As Integer, last As Integer, p As Integer) As Double()
            Dim r(last) As Double
            Dim sum = 0.0
            For i = first To last
                sum += x(i)
                If i - p >= first Then sum -= x(i - p)
                If i >= first + p - 1 Then r(i) = sum / p
            Next
            Return r
        End Function

        ''' <summary>Seeded with the simple average of the first p values, then smoothed by 2 / (p + 1).</summary>
        Private Shared Function ExponentialAverage(x As Double(), first As Integer, last As Integer, p As Integer) As Double()
            Dim r(last) As Double
            Dim seed = first + p - 1
            If seed > last Then Return r
            Dim k = 2.0 / (p + 1)
            For i = first To seed
                r(seed) += x(i) / p
            Next
            For i = seed + 1 To last
                r(i) = r(i - 1) + k * (x(i) - r(i - 1))
            Next
            Return r
        End Function

        Private Shared Function Combine(last As Integer, factors As Double(), ParamArray series As Double()()) As Double()
            Dim r(last) As Double
            For i = 0 To last
                For k = 0 To series.Length - 1
                    r(i) += factors(k) * series(k)(i)
                Next
            Next
            Return r
        End Function

    End Class

End Namespace
