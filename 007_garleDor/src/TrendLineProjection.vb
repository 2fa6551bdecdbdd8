' Emits buy or sell signals when a price sits within a tolerance band around a trend line fitted
' to the preceding candles. GetData slides a window of e.Candles bars across the loaded OHLC data
' and asks Get_Trendline_Direction for a direction at each later bar. A rising line gives Buy and
' a falling line gives Sell. The line is drawn either through the window's first and last candles
' or by a least-squares fit. Signals are recorded at the bar's low for buys and its high for
' sells, then Process runs on them.
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Abstracts

Imports MathNet.Numerics.LinearRegression

<Serializable>
Public NotInheritable Class TrendLineProjection
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim Info As New AddinClassInfo With {.Title = "[i] Trendline Projection", .Description = "Determines if current price falls within the tolerance of the projected trendline and signals buy or sell based on the slope of the trendline."}
            With Info
                .UniqueGUID = "F5C6C7E5-CF30-4064-B1A5-7519132B5F3E"
                .AddinType = AddinClassInfo.EnumAddinType.Signal
                .Released = New Date(2013, 6, 21)
                .QuickInfoURL = "http://www.signal-docs.example/help/manual/signals/20_Trendline_Projection.htm"
            End With
            Return Info
        End Get
    End Property


    Public Function GetData(ByVal e As TrendLineProjectionInput) As Addin.SignalOutput
        Dim Return_Value As New SignalOutput
        If e.IsValid = False Then
            With Return_Value
                .Errors.Clear()
                .Errors.Add(e.Errors)
                If .Errors.HasErrors = False Then
                    .Errors.Add("Check input")
                End If

            End With
            Return Return_Value
        End If
        With e
            Dim Price_Data As HistoricalDataPointChain = .garleDor.Data.OHLC(e)
            If Price_Data.Data.Count > 0 Then

                ' There must be more bars than the window length; otherwise no signal is produced,
                ' Process is not called and no error is added.
                If Price_Data.Data.Count > e.Candles Then
                    For hd_index = e.Candles To Price_Data.Data.Count - 1
                        Dim cpd = Price_Data.Data(hd_index)
                        ' The window holds the Candles bars just before the current one; with
                        ' Candles 3, the bar at index 3 is judged against indices 0 to 2 and the
                        ' bar at index 4 against 1 to 3.
                        Dim Proj_Dir = Get_Trendline_Direction(Price_Data.Data.Skip(hd_index - e.Candles).Take(e.Candles).ToList(), cpd, e)
                        If Proj_Dir <> SignalOutputItem.EnumSignalType.None Then
                            Return_Value.Data.Add(New SignalOutputItem(CDec(If(Proj_Dir = SignalOutputItem.EnumSignalType.Buy, cpd.Low, cpd.High)), cpd.Date, Proj_Dir))
                        End If
                    Next

                    Process(Return_Value, e)
                End If
            Else
                Return_Value.Errors.Add("Data not ready!")
            End If
            Price_Data = Nothing
            Return Return_Value

        End With

    End Function


    Private Function Get_Trendline_Direction(ByVal PriceWindow As IEnumerable(Of HistoricalDataPoint), ByVal CP As HistoricalDataPoint, ByVal e As TrendLineProjectionInput) As SignalOutputItem.EnumSignalType
        Dim Return_Value As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.None
        Dim Projects_To = New CorrdPoint, Slope As Decimal, yIntercept As Decimal
        ' The current bar is read with Current_Price_Type, while the line itself is built from the
        ' window's Compare_Type values.
        Dim Observered = CP.GetPricePointValue(e.Current_Price_Type)
        With e
            Select Case .Projection_Method
                Case TrendLineProjectionInput.EnumTrendLineProjectionMethod.First_and_Last_Candle
                    Dim First = PriceWindow.First, Last = PriceWindow.Last
                    Dim C1, C2 As CorrdPoint
                    C1 = New CorrdPoint
                    C2 = New CorrdPoint
                    First = PriceWindow.First
                    Last = PriceWindow.Last
                    C1 = New CorrdPoint(First.Coord.X, First.GetPricePointValue(e.Compare_Type))
                    C2 = New CorrdPoint(Last.Coord.X, Last.GetPricePointValue(e.Compare_Type))

                    ' Two-point line through the first and last bar coordinates of the window; the
                    ' intercept solves y = mx + b at the first point.
                    Slope = (C2.Y - C1.Y) / (C2.X - C1.X)
                    yIntercept = C1.Y - (Slope * C1.X)
                Case TrendLineProjectionInput.EnumTrendLineProjectionMethod.Linear_Regression

                    ' X values here are date ticks; SimpleRegression.Fit returns a tuple with the
                    ' intercept as Item1 and the slope as Item2.
                    Dim Xs = (From Y In PriceWindow Select CDbl(Y.Date.Ticks)).ToArray
                    Dim Ys = (From Y In PriceWindow Select CDbl(Y.GetPricePointValue(e.Compare_Type))).ToArray
                    With MathNet.Numerics.LinearRegression.SimpleRegression.Fit(Xs, Ys)
                        yIntercept = CDec(.Item1)
                        Slope = CDec(.Item2)
                    End With
            End Select

            Projects_To.X = CP.Coord.X
            Projects_To.Y = (Slope * Projects_To.X) + yIntercept
            ' Direction comes only from the sign of the slope; a flat line returns None at once
            ' and the tolerance check is skipped.
            Return_Value = If(Slope > 0, SignalOutputItem.EnumSignalType.Buy, If(Slope = 0, SignalOutputItem.EnumSignalType.None, SignalOutputItem.EnumSignalType.Sell))
            If Return_Value = SignalOutputItem.EnumSignalType.None Then
                Return Return_Value
            End If
            ' The signal is kept only when the observed price lies strictly between projected plus
            ' Minimum_Tolerance and projected plus Maximum_Tolerance; with a projection of 100, a
            ' minimum of -0.5 and a maximum of 0.5, 100.2 keeps it while 100.5 or 99.5 clears it.
            If .Maximum_Tolerance + Projects_To.Y <= Observered OrElse .Minimum_Tolerance + Projects_To.Y >= Observered Then
                Return_Value = SignalOutputItem.EnumSignalType.None
            End If
            Return Return_Value
        End With

    End Function


End Class
