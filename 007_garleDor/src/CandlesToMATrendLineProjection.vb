' Scans the price history for candles where a straight trendline through recent prices is
' projected to cross a trendline through recent moving-average values within a set number of
' future candles. GetData validates the input and gets the OHLC chain and one moving-average line.
' For each candle with enough history, it takes the lookback candles and the matching averages and
' passes them to getresult. getresult builds both two-point lines and asks getnode for their
' crossing. A crossing that falls in the forward window becomes a Buy at the candle low or a Sell
' at the candle high.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data

<Serializable()>
Public NotInheritable Class CandlesToMATrendLineProjection : Inherits LocalSignalBase

    ''' <summary>
    ''' Registers this class with the add-in system as a Signal, with a title, description and fixed
    ''' identifier.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo

        Get

            Dim info As New AddinClassInfo With {.Title = "[i] Candles & Moving Average Trendline Intersection", .Description = "Determines if the intersection of candles and moving average trendline will intersect before a given point in time."}
            info.UniqueGUID = "231CA636-5CF3-4F2A-B4BF-F5E5C7196A6A"

            info.AddinType = AddinClassInfo.EnumAddinType.Signal

            info.Released = #8/9/2013#
            info.QuickInfoURL = "http://help.example/Manual/Strategy_Reference/Signals/20_Candles_Moving_Average_Trendline_Intersection.htm"
            Return info
        End Get
    End Property

    Public Function GetData(ByVal e As CandlesToMATrendLineProjectionInput) As SignalOutput

        Dim x As New SignalOutput

        ' On invalid input, the output carries only the input's own errors, plus a generic message
        ' if the input reported none.
        If Not e.IsValid Then
            x.Errors.Clear()
            x.Errors.Add(e.Errors)
            If Not x.Errors.HasErrors Then x.Errors.Add("Check input")
            Return x
        End If

        Dim c As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)

        ' Largest lookback needed 
        Dim m As Integer = Math.Max(Math.Max(e.Candles_Look_Back, e.Period), e.Moving_Average_Look_Back)

        Dim limit As Integer = c.Data.Count
        If limit <= 0 Then
            x.Errors.Add("Data not ready!")
            Return x
        End If

        ' At least m + 1 candles are needed, because the loop reads up to index m and the windows
        ' before it must exist.
        If limit <= m Then
            x.Errors.Add("Data not ready!")
            Return x
        End If

        Dim MovingTrendLine As TechnicalOutput = DataHelper.GetMovingAverageLine(e, c, e.Moving_Average_Type)
        If Not MovingTrendLine.Data.Any Then
            x.Errors.Add("No data")
            Return x
        End If
        ' Only the first chain of the moving-average output is used.
        Dim MovingTrendLineHistoricalDataPointChain As TechnicalDataChain = MovingTrendLine.Data(0)

        Dim ri As CandlesToMATrendLineProjectionResult
        For i As Integer = m To limit - 1

            Dim currentCandle As HistoricalDataPoint = c.Data(i)   ' get current candle

            ' Takes the window ending at the current candle. For i = 10 and a lookback of 3, it
            ' skips 8 and takes 3, giving indices 8, 9 and 10.
            Dim candles As IEnumerable(Of HistoricalDataPoint) = c.Data.Skip(i - (e.Candles_Look_Back - 1)).Take(e.Candles_Look_Back).ToList  ' get the lookback candles

            ' Keeps non-null averages dated at or before the current candle. It reverses them,
            ' takes the lookback count and reverses again, so the newest N values end up in their
            ' original order.
            Dim tAverages As IEnumerable(Of TechnicalOutputItem) = MovingTrendLineHistoricalDataPointChain.Data.Where(Function(o As TechnicalOutputItem) o IsNot Nothing AndAlso o.Date <= currentCandle.Date).Reverse.ToList
            tAverages = tAverages.Take(e.Moving_Average_Look_Back).Reverse.ToList

            ' At this point we have the last candles, and the last moving average values
            ' Determine trendline for the candles, moving average trendlines, and then find 
            ' if any intersection will occure.

            If tAverages.Count > 1 AndAlso candles.Count > 1 Then

                ri = getresult(candles, tAverages, e)

                ' Invalid marks a flat price line, so such a crossing yields no signal.
                If ri.SignalType <> SignalOutputItem.EnumSignalType.Invalid AndAlso ri.Intersects Then

                    ' The window bounds are built the same way as the moving-average points, so
                    ' they share the X scale of the crossing point. The end bound t lies
                    ' Maximum_Intersection_Distance * Interval minutes ahead, for example 2 * 5 =
                    ' 10 minutes.
                    Dim s As Decimal = (New CorrdPoint(MarketMath.DateToValue(currentCandle.Date), 0)).X
                    Dim t As Decimal = (New CorrdPoint(MarketMath.DateToValue(currentCandle.Date.AddMinutes(e.Maximum_Intersection_Distance * e.Interval)), 0)).X
                    ' The crossing must lie strictly after the current candle and no later than
                    ' the window end.
                    If ri.Point.X > s AndAlso ri.Point.X <= t Then
                        x.Data.Add(New SignalOutputItem(If(ri.SignalType = SignalOutputItem.EnumSignalType.Buy, currentCandle.Low, currentCandle.High), currentCandle.Date, ri.SignalType))
                    End If

                End If

            End If

        Next

        ' The collected signals are passed to the base class Process before being returned.
        Process(x, e)
        Return x

    End Function

    ''' <summary>
    ''' Converts the first and last candle and the first and last average into line endpoints. It
    ''' then asks getnode whether the lines cross. The direction of the price line gives the signal
    ''' type.
    ''' </summary>
    Private Function getresult(ByVal prices As IEnumerable(Of HistoricalDataPoint), ByVal movingaverages As IEnumerable(Of TechnicalOutputItem), ByVal e As CandlesToMATrendLineProjectionInput) As CandlesToMATrendLineProjectionResult

        Dim pricefirstpoint As HistoricalDataPoint = prices.First
        Dim pricelastpoint As HistoricalDataPoint = prices.Last
        Dim moveaveragefirstpoint As TechnicalOutputItem = movingaverages.First
        Dim moveaveragelastpoint As TechnicalOutputItem = movingaverages.Last

        Dim pricepoint1 As New CorrdPoint
        Dim pricepoint2 As New CorrdPoint
        Dim moveaveragepoint1 As New CorrdPoint
        Dim moveaveragepoint2 As New CorrdPoint
        Dim moveaverageB As Decimal


        Dim priceM, priceB, moveaverageM As Decimal
        Select Case e.Projection_Method
            Case CandlesToMATrendLineProjectionInput.EnumCandlesToMATrendLineProjectionMethod.First_and_Last_Candle

                ' Each price point's Y is the candle price chosen by Compare_Type.
                pricepoint1 = New CorrdPoint(pricefirstpoint.Coord().X, pricefirstpoint.GetPricePointValue(e.Compare_Type))
                pricepoint2 = New CorrdPoint(pricelastpoint.Coord().X, pricelastpoint.GetPricePointValue(e.Compare_Type))


                priceM = (pricepoint2.Y - pricepoint1.Y) / (pricepoint2.X - pricepoint1.X)
                priceB = pricepoint1.Y - priceM * pricepoint1.X

                moveaveragepoint1 = New CorrdPoint(MarketMath.DateToValue(moveaveragefirstpoint.Date), moveaveragefirstpoint.Value)
                moveaveragepoint2 = New CorrdPoint(MarketMath.DateToValue(moveaveragelastpoint.Date), moveaveragelastpoint.Value)


                moveaverageM = (moveaveragepoint2.Y - moveaveragepoint1.Y) / (moveaveragepoint2.X - moveaveragepoint1.X)
                moveaverageB = moveaveragepoint1.Y - (moveaverageM * moveaveragepoint1.X)

            Case CandlesToMATrendLineProjectionInput.EnumCandlesToMATrendLineProjectionMethod.Linear_Regression

        End Select


        Dim result As CandlesToMATrendLineProjectionResult = getnode(pricepoint1, pricepoint2, moveaveragepoint1, moveaveragepoint2)

        If result Is Nothing Then
            result = New CandlesToMATrendLineProjectionResult
            result.Intersects = False
            Return result
        Else
            ' A rising price line gives Buy, a falling one Sell and a flat one Invalid. For
            ' example, a close of 10 then 12 gives Buy.
            result.SignalType = If(pricepoint2.Y > pricepoint1.Y, SignalOutputItem.EnumSignalType.Buy, If(pricepoint2.Y = pricepoint1.Y, SignalOutputItem.EnumSignalType.Invalid, SignalOutputItem.EnumSignalType.Sell))
            result.Intersects = True
            Return result
        End If

    End Function

    'node find function finding the intersection point (Nothing if none)
    Public Function getnode(ByVal A As CorrdPoint, ByVal B As CorrdPoint, ByVal C As CorrdPoint, ByVal D As CorrdPoint) As CandlesToMATrendLineProjectionResult


        ' Line AB runs from A to B and line CD from C to D. Each is stored as its rise and run.
        Dim dAy As Double = Convert.ToDouble(B.Y - A.Y)
        Dim nAx As Double = Convert.ToDouble(B.X - A.X)
        Dim dBy As Double = Convert.ToDouble(D.Y - C.Y)
        Dim dBx As Double = Convert.ToDouble(D.X - C.X)

        ' Cross-multiplied slopes are equal when the lines are parallel or the same line, so no
        ' single crossing exists.
        If dAy * dBx = dBy * nAx Then
            Return Nothing
        End If

        ' Solves the crossing X from A.Y + mAB(X - A.X) = C.Y + mCD(X - C.X), multiplied through
        ' by both runs. The variable y holds this horizontal coordinate.
        Dim y As Double = (Convert.ToDouble(C.Y - A.Y) * nAx * dBx + dAy * dBx * Convert.ToDouble(A.X) - dBy * nAx * Convert.ToDouble(C.X)) / (dAy * dBx - dBy * nAx)
        ' The variable x holds the crossing's vertical value, read off line AB. This is why the
        ' point is built as (y, x).
        Dim x As Double = Convert.ToDouble(A.Y) + dAy / nAx * (y - Convert.ToDouble(A.X))

        Return New CandlesToMATrendLineProjectionResult(New CorrdPoint(y, x))

    End Function

End Class

''' <summary>
''' Carries one crossing test result. The empty constructor means no crossing with an Invalid
''' signal. The point constructor marks a crossing, and getresult then sets the direction.
''' </summary>
Public NotInheritable Class CandlesToMATrendLineProjectionResult

    Friend Intersects As Boolean = False
    Friend SignalType As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Invalid
    Friend Point As CorrdPoint
    Public Sub New()
    End Sub
    Public Sub New(p As CorrdPoint)
        Point = p
        Intersects = True
    End Sub

End Class
