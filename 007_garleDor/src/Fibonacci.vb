' Emits bullish or bearish signals when a bar crosses, or trades beyond, a Fibonacci level derived
' from two swing pivots. GetData validates the input, loads OHLC bars, collects pivots with
' GetPivots, and sets a maximum and minimum pivot-to-pivot distance either from fixed values or
' from ATR multiples. For each bar from Look_Back onward it takes the latest pivot at least
' Look_Back bar-durations old. It then takes an earlier pivot of the type given by that pivot's
' GetInvertedSwingPointType that lies within the distance bounds, and compares the bar against
' e.GetFibonacciLevel of the two extremes. Collected signals go through Process before return.
Imports garleDor.Addin
Imports garleDor.DataHelper
Imports garleDor.Enums
Imports garleDor.Data

<Serializable()> _
Public NotInheritable Class Fibonacci
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim _info = New AddinClassInfo
            _info.Title = "[i] Fibonacci Levels"
            _info.Description = "Signals buy or sell when specified Fibonacci levels are breached."
            _info.UniqueGUID = "8CA835A0-2B20-4996-A789-0F04B867C75C"
            _info.AddinType = AddinClassInfo.EnumAddinType.Indicator
            _info.Released = New Date(2013, 7, 12)
            _info.QuickInfoURL = "http://www.help.example/DataWarehouse/Help/Manual/05_Working_With_Platform/_Strategies/Strategy_Reference/Signals/20_Fibonacci_Levels.htm"

            Return _info
        End Get
    End Property

    Public Function GetData(ByVal e As FibonacciInput) As SignalOutput

#Region "Standard Input Validation 1/2"
        Dim _output = New SignalOutput
        If Not e.IsValid Then
            _output.Errors.Clear()
            _output.Errors.Add(e.Errors)
            If Not _output.HasErrors Then _output.Errors.Add("Check input")
            Return _output
        End If
#End Region

        'dynamically measured variable
        Dim _data As HistoricalDataPointChain
        _data = e.garleDor.Data.OHLC(e)

        'variable specific validation
        If Not _data.Data.Count > e.Look_Back Then
            _output.Errors.Add("Data not ready!")
            GoTo BUILD_SIGNAL
        End If
        ' At least three bars are required; Data(0) and Data(1) are also read below to measure the
        ' bar spacing.
        If _data.Data.Count <= 2 Then
            _output.Errors.Add("Data not ready!")
            GoTo BUILD_SIGNAL
        End If

        Dim _snap_point As DateTime


#Region "Complete Intervals Only"

        Dim _pivots As List(Of SwingPoint)
        If e.Use_Complete_Intervals_Only Then
            ' Pivots come only from non-null bars dated strictly before the snap point of the last
            ' bar, so bars in the interval that is still forming cannot become pivots.
            _snap_point = _data.GetSnapPoint(_data.Data.Last.Date)
            _pivots = GetPivots(_data.Data.Where(Function(pp) pp IsNot Nothing AndAlso pp.Date < _snap_point).ToList, e.Search_Type, SwingPoint.EnumSwingPointSearchFilter.All)
        Else
            _pivots = GetPivots(_data.Data, e.Search_Type, SwingPoint.EnumSwingPointSearchFilter.All)
        End If

        ' Without pivots no level can be drawn, so the empty output still goes through Process and
        ' carries no error.
        If Not _pivots.Count > 0 Then GoTo PROCESS_SIGNAL

#End Region

#Region "Set Up"

        'Create Bartype delta to reconstruct bartime from the latest _pivot_result.Date
        Dim _bartype_delta As Double = Math.Abs(_data.Data(0).Date.Subtract(_data.Data(1).Date).TotalMinutes)
        Dim _last_last_pivot As SwingPoint
        'create an instance of the prior peak nearest to X bars back
        Dim _last_pivot As SwingPoint
        Dim _last_pivot_level_price As Decimal

        Dim _last_pivot_search_date As DateTime
        Dim _last_pivot_search_price As Decimal
        Dim _last_pivot_search_type As SwingPoint.EnumSwingPointType = SwingPoint.EnumSwingPointType.Swing_High_Point
        Dim _maximum_to_search As Decimal
        Dim _minimum_to_search As Decimal
#End Region

#Region "Set Up Configuraion"
        ' Fixed takes the input bounds directly; any other selection scales a 1x ATR from
        ' DataHelper.GetATR, so an ATR of 2 with factors 3 and 0.5 gives bounds of 6 and 1.
        Select Case e.Peak_To_Valley_Selection
            Case EnumATRBasedContraintSelection.Fixed
                _maximum_to_search = e.Maximum
                _minimum_to_search = e.Minimum

            Case Else

                'get the ATR
                Dim _ATR = DataHelper.GetATR(New A.ATRBasedConstraintSettings With {.Average_True_Range_Factor = 1,
                                             .Selection_Method = e.Peak_To_Valley_Selection,
                                             .ATR_Type = e.ATR_Type,
                                             .Maximum = 0,
                                             .Minimum = 0},
                                             _data)
                _maximum_to_search = e.Maximum_ATR_Factor * _ATR
                _minimum_to_search = e.Minimum_ATR_Factor * _ATR

                'override ATR settings
                If e.Apply_Fixed_Min_Max Then
                    ' Fixed values can only tighten the ATR range: with an ATR maximum of 6, a
                    ' fixed Maximum of 4 gives 4 but 8 keeps 6; with an ATR minimum of 1, a fixed
                    ' Minimum of 1.5 gives 1.5. A fixed value of zero, or an ATR bound of zero,
                    ' leaves the ATR bound unchanged.
                    _maximum_to_search = If(e.Maximum < _maximum_to_search AndAlso
                                            e.Maximum > 0 AndAlso
                                            _maximum_to_search > 0, e.Maximum, _maximum_to_search)
                    _minimum_to_search = If(e.Minimum > _minimum_to_search AndAlso
                                            e.Minimum > 0 AndAlso
                                            _minimum_to_search > 0, e.Minimum, _minimum_to_search)
                End If

        End Select

#End Region

        For idx_current_date = e.Look_Back To _data.Data.Count - 1 Step 1

            Dim _current_price = _data.Data(CInt(idx_current_date))
            ' Math.Max only matters when Look_Back is zero; then the first bar is compared with
            ' itself.
            Dim _prior_price = _data.Data(CInt(Math.Max(idx_current_date - 1, 0)))

            ' The cutoff is measured in time from the spacing of the first two bars, so with
            ' 5-minute bars and a Look_Back of 3 it lies 15 minutes before the current bar.
            _last_pivot_search_date = _current_price.Date.AddMinutes(_bartype_delta * Convert.ToDouble(e.Look_Back) * -1)

            'get the last pivot low point from the pivots with in the range
            _last_pivot = _pivots.LastOrDefault(Function(o) o.DataPoint.Date <= _last_pivot_search_date)

            'there is no pivot, so it doesnt matter
            If _last_pivot Is Nothing Then Continue For

            ' The search date is reused to hold the pivot's own date, so the next search looks
            ' strictly before it.
            _last_pivot_search_date = _last_pivot.DataPoint.Date
            _last_pivot_search_price = _last_pivot.ExtremePrice
            _last_pivot_search_type = _last_pivot.GetInvertedSwingPointType

            'Now look for the peak prior to that date 
            _last_last_pivot = _pivots.LastOrDefault(Function(o) o.DataPoint.Date < _last_pivot_search_date AndAlso _
                                   o.SwingPointType = _last_pivot_search_type AndAlso _
                                   MeetsMaximumDistance(o.ExtremePrice, _
                                                        _last_pivot_search_price, _
                                                        _maximum_to_search) AndAlso _
                                    MeetsMinimumDistance(o.ExtremePrice, _
                                                        _last_pivot_search_price, _
                                                        _minimum_to_search))


            'there is a valid low date as well now do the fibonacci extension level
            If _last_last_pivot IsNot Nothing Then


#Region "Iterate through data looking for signal"

                ' A swing low as the latest pivot selects the bullish branch and any other type
                ' selects the bearish branch; the same flag goes to GetFibonacciLevel together
                ' with both extremes.
                Dim _is_valid_pivot As Boolean = (_last_pivot.SwingPointType = SwingPoint.EnumSwingPointType.Swing_Low_Point)
                _last_pivot_level_price = e.GetFibonacciLevel(_last_pivot.ExtremePrice,
                                                              _last_last_pivot.ExtremePrice,
                                                              _is_valid_pivot)

                'lookback from top to determine if there was a valid cross 
                Dim _signal As Boolean = False
                If _is_valid_pivot Then
                    '-----------------------------------------
                    'Draw a   long signal whenever:
                    '-----------------------------------------
                    'current candle is above the cross price

                    Select Case e.Signal_Method
                        Case EnumSignalMethod.Crossing_Above_or_Below
                            ' Crossing passes the prior bar's Low and the current bar's High to
                            ' CrossesAbove, so a move across the level between two bars can count;
                            ' a Signal_Method matched by neither case leaves _signal False.
                            If CrossesAbove(CDec(_prior_price.Low),
                                            CDec(_current_price.High),
                                            _last_pivot_level_price) Then
                                _signal = True
                            End If

                        Case EnumSignalMethod.Trading_Above_Or_Below

                            ' Trading mode fires on every bar whose Close is strictly above the
                            ' level, not only on the first such bar.
                            _signal = _current_price.Close > _last_pivot_level_price

                    End Select


                    If _signal Then
                        _output.Data.Add(New SignalOutputItem(_current_price, SignalOutputItem.EnumSignalType.BullishSignal))
                    End If

                Else
                    '-----------------------------------------
                    'Draw a short signal whenever:
                    '-----------------------------------------
                    'current candle fell below the cross price

                    Select Case e.Signal_Method
                        Case EnumSignalMethod.Crossing_Above_or_Below
                            ' Mirrors the bullish test, using the prior bar's High and the current
                            ' bar's Low.
                            If CrossesBelow(CDec(_prior_price.High),
                                            CDec(_current_price.Low),
                                            _last_pivot_level_price) Then
                                _signal = True
                            End If

                        Case EnumSignalMethod.Trading_Above_Or_Below
                            _signal = _current_price.Close < _last_pivot_level_price


                    End Select

                    If _signal Then
                        _output.Data.Add(New SignalOutputItem(_current_price, SignalOutputItem.EnumSignalType.BearishSignal))
                    End If

                End If

#End Region

            End If

        Next

PROCESS_SIGNAL:

        ' The no-pivot jump and the normal loop both end here; only the data-not-ready exits skip
        ' Process.
        Process(_output, e)

BUILD_SIGNAL:
        Return _output

    End Function

End Class
