Imports garleDor.Addin
Imports garleDor.Data

''' <summary>
''' Draws a Renko line over the price area. Brick size comes from DataHelper.GetATR, so it follows
''' the input's settings rather than a fixed amount.
''' </summary>
Public NotInheritable Class RenkoLineIndicator
    Inherits TechnicalBase
    Private _AddinInfo As AddinClassInfo
#Region "Add-In Info"
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            ' Built once per instance and then reused, so later changes to the returned object
            ' stay visible to every caller.
            If _AddinInfo Is Nothing Then
                _AddinInfo = New AddinClassInfo()
                With _AddinInfo
                    .Title = "[i] Renko Line"
                    .Description = "Renko Line are price charts based on Renko charts. The lines are drawn based on the brick size and other parameters."
                    .UniqueGUID = "813D7E11-F205-43D9-8B24-41ABC0125579"
                    .Tag = ""
                    .UpdateURLFolder = "http://www.addin-vendor.example/Install/AppFiles/"
                    .ChartType = AddinClassInfo.EnumChartType.Main_Price_Area
                    .AddinType = AddinClassInfo.EnumAddinType.Customer
                    .Released = New Date(2016, 8, 24)
                    .Version = "2.0"
                End With
            End If
            Return _AddinInfo
        End Get
    End Property
#End Region
    Public Function GetData(e As RenkoLineIndicatorInput) As TechnicalOutput
        Return GetDataShared(e)
    End Function
    Friend Shared Function GetDataShared(e As RenkoLineIndicatorInput) As TechnicalOutput
        Dim hc As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Dim t As New TechnicalOutput
        ' A single bar cannot produce a move, so at least two are required; otherwise only the
        ' error is returned.
        If hc.Data.Count > 1 Then
            Dim o As New TechnicalDataChain("Renko Line")
            Dim oDirection As New TechnicalDataChain("Renko Direction")
            Dim BrickSize As Decimal
            BrickSize = DataHelper.GetATR(e, hc)
            If BrickSize > 0 Then
                ' /* Renko style.
                'Although renko charts are time independent, bricks are defined to be either up- or down-  trending. The direction can only change when price goes from trending upwards to trending downwards  (or vice-versa) by at least twice the size of the brick. This allows simple delineation of new trends   Renko Style 
                'Renko 0 is the normal interpretation. When there is a new two price up movement, it is reflected as a new renko with a height of one box size (diagram 2), so no price movement from Renko style is lost. With numbers this equals: (125-124)/1=1 or (112.92-111.75)/0.5=2.34, which is floored to two renkos at 111.92 and 112.42.
                'Renko 1 starts a new box at the low of the current bar, instead of the body
                'Renko 2 works the same as renko 0 with the difference that if the current renko is up the next renko starts at the current low, otherwise it starts with the high.

                Dim hFirst As HistoricalDataPoint = hc.Data(0)
                ' Previous stays the first bar's price for the whole loop, and the Normal style
                ' measures every move from this anchor.
                Dim Previous As Decimal = hFirst.GetPricePointValue(e.Price_Type)
                Dim LevelPrevious As Decimal = Previous
                Dim Level As Decimal
                Dim MovementSize As Integer
                Dim DirectionCounter As Integer, MinusDirectionCounter As Integer
                ' Bar 0 is compared with itself, so it always lands in the flat branch and seeds
                ' the line at the start price.
                For n As Integer = 0 To hc.Data.Count - 1
                    Dim hLast As HistoricalDataPoint
                    Dim h As HistoricalDataPoint = hc.Data(n)
                    Level = h.GetPricePointValue(e.Price_Type)

                    'Has more impact on the first bar
                    Select Case e.Calculation_Style
                        ' On a bullish bar the reference becomes the prior low, or the lower of
                        ' both lows. Otherwise it becomes the prior high, or the higher of both
                        ' highs. IIf evaluates both branches either way.
                        Case RenkoBaseInput.EnumRenkoStyle.Low_From_Previous_Bar_If_Current_Above_Open, RenkoBaseInput.EnumRenkoStyle.Lowest_Between_Previous_And_Current_Bar_If_Current_Above_Open
                            'Get the low from the last bar 
                            If n > 0 Then
                                hLast = hc.Data(n - 1)
                                If h.IsBullish Then
                                    LevelPrevious = IIf(e.Calculation_Style = RenkoBaseInput.EnumRenkoStyle.Low_From_Previous_Bar_If_Current_Above_Open, hLast.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.Low), Math.Min(hLast.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.Low), h.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.Low)))
                                Else
                                    LevelPrevious = IIf(e.Calculation_Style = RenkoBaseInput.EnumRenkoStyle.Low_From_Previous_Bar_If_Current_Above_Open, hLast.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.High), Math.Max(hLast.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.High), h.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.High)))
                                End If
                            End If
                        Case RenkoBaseInput.EnumRenkoStyle.Low_From_Previous_Bar_If_Current_Below_Open, RenkoBaseInput.EnumRenkoStyle.Lowest_Between_Previous_And_Current_Bar_If_Current_Below_Open
                            'Get the low from the last bar 
                            If n > 0 Then
                                hLast = hc.Data(n - 1)
                                If h.IsBearish Then
                                    LevelPrevious = IIf(e.Calculation_Style = RenkoBaseInput.EnumRenkoStyle.Low_From_Previous_Bar_If_Current_Below_Open, hLast.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.Low), Math.Min(hLast.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.Low), h.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.Low)))
                                Else
                                    LevelPrevious = IIf(e.Calculation_Style = RenkoBaseInput.EnumRenkoStyle.Low_From_Previous_Bar_If_Current_Below_Open, hLast.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.High), Math.Max(hLast.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.High), h.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.High)))
                                End If
                            End If
                        Case RenkoBaseInput.EnumRenkoStyle.Normal
                            ' Net bricks times brick size on top of the anchor: anchor 100, brick
                            ' 2, with 3 up and 1 down, gives 104.
                            If n > 0 Then LevelPrevious = (DirectionCounter - MinusDirectionCounter) * BrickSize + Previous 'Adds renko's of both 
                    End Select

                    ' A move of exactly one brick counts. Level 107 from 100 with brick 2 gives
                    ' Floor(3.5) = 3 bricks.
                    If Level - LevelPrevious >= BrickSize Then
                        ' Convert.ToInt32 throws OverflowException if the brick count exceeds the
                        ' Int32 range.
                        MovementSize = Convert.ToInt32(Math.Floor(Math.Abs((Level - LevelPrevious) / BrickSize)))
                        TheGoodOne(o, oDirection, 1, h, MovementSize, LevelPrevious, BrickSize, e.Calculation_Style)
                        DirectionCounter += MovementSize
                    ElseIf Level - LevelPrevious <= BrickSize * -1 Then
                        MovementSize = Convert.ToInt32(Math.Floor(Math.Abs((Level - LevelPrevious) / BrickSize)))
                        TheGoodOne(o, oDirection, -1, h, MovementSize, LevelPrevious, BrickSize, e.Calculation_Style)
                        MinusDirectionCounter += MovementSize
                    Else
                        ' A move of less than a full brick adds one flat point at the reference
                        ' level with direction 0.
                        MovementSize = 1
                        TheGoodOne(o, oDirection, 0, h, MovementSize, LevelPrevious, BrickSize, e.Calculation_Style)
                    End If
                Next

            Else
                ' This error goes to the input, not to t, and the empty line chain is still added
                ' below.
                e.Errors.Add("Base brick size  is not greater that 0.")
            End If
            o.Pen = e.Period_Color
            t.Data.Add(o)
            ' Both chains always gain points in pairs, so they stay the same length.
            If e.IncludeRenkoDirectionalData Then
                t.Data.Add(oDirection)
            End If
        Else
            t.Errors.Add("Data not ready!")
        End If
        hc = Nothing
        Return t
    End Function
    ''' <summary>
    ''' Adds MovementSize points. In Normal style each point is one brick further: from 100 with
    ''' brick 2, three steps up give 102, 104 and 106. The other styles repeat the reference level.
    ''' </summary>
    Private Shared Sub TheGoodOne(oTC As TechnicalDataChain, oDirection As TechnicalDataChain, Direction As Decimal, h As HistoricalDataPoint, MovementSize As Integer, Previous As Decimal, BrickSize As Decimal, Style As RenkoBaseInput.EnumRenkoStyle)
        Dim oPrice As Decimal

        For szI As Integer = 1 To MovementSize
            If Style = RenkoBaseInput.EnumRenkoStyle.Normal Then
                oPrice = Previous + (szI * Direction * BrickSize)
            Else
                oPrice = Previous
            End If
            ' Runs only on the first step of a move, and only once the chain has a point. A point
            ' at the new price on the previous point's date makes the line jump vertically before
            ' it advances.
            If oTC.Data.Count > 0 AndAlso szI = 1 Then
                Dim lPrevious As Integer
                Dim oTechnicalOutputItem As TechnicalOutputItem
                lPrevious = oTC.Data.Count - 1
                oTechnicalOutputItem = oTC.Data(lPrevious)
                'Copy previous point 
                If oDirection.Data(lPrevious).Value <> Direction AndAlso oTechnicalOutputItem.Value <> oPrice Then
                    oTC.Data.Add(New TechnicalOutputItem(oPrice, oTechnicalOutputItem.Date))
                    oDirection.Data.Add(New TechnicalOutputItem(0D, oTechnicalOutputItem.Date))
                End If

            End If
            ' Several bricks in one bar share that bar's date.
            oTC.Data.Add(New TechnicalOutputItem(oPrice, h.Date))
            oDirection.Data.Add(New TechnicalOutputItem(Direction, h.Date))
        Next
    End Sub

End Class
