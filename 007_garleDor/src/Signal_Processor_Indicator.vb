''' <summary>
''' Validates the input and then loads the OHLC bars. For each bar from the first full window
''' onward, it selects a window of bars and computes scaled price differences between pairs of bars
''' inside it, filtered by bullish or bearish shape. It averages those differences and adds a base
''' value chosen by Difference_Central_Type. CalcPointDifferences does the per-window pairing. The
''' result is one "Study 1" chain.
''' </summary>
<Serializable>
Public NotInheritable Class Signal_Processor_Indicator
    Inherits Addin.TechnicalBase

    ''' <summary>
    ''' A new info object is constructed on every read; nothing is cached.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With {.Title = "[i] Signal Processing Indicator",
                                                  .Description = "Used to locate or detect components of interest in a measured chart data.",
                                                  .UniqueGUID = "ABEFA18B-3678-4E5F-A225-8FCDB6A75558",
                                                  .AddinType = Addin.AddinClassInfo.EnumAddinType.Technical_Study,
                                                  .Released = New Date(2017, 7, 22),
                                                  .ChartType = Addin.AddinClassInfo.EnumChartType.Own_Panel}
        End Get
    End Property

    Public Function GetData(e As Signal_ProcessorInput) As Addin.TechnicalOutput

        Dim _Output As New Addin.TechnicalOutput

        ' On invalid input, any errors are cleared, a missing symbol adds a message, and the
        ' input's own errors are copied in. A generic message is added last if nothing else was,
        ' so this path never returns an empty error list.
        If Not e.IsValid Then
            _Output.Errors.Clear()
            If e.Symbol = Nothing Then
                _Output.Errors.Add("Please add symbol")
            End If
            _Output.Errors.Add(e.Errors)
            If Not _Output.Errors.HasErrors Then _Output.Errors.Add("Check input")
            Return _Output
        End If

        Dim _Data As Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        ' The series must hold at least window size plus shift bars. For example, size 10 with
        ' shift 2 needs 12 bars.
        If _Data.Data.Count < (e.Selection_Window_Size + e.Selection_Shift) Then
            _Output.Errors.Add("Data not ready!")
            Return _Output
        End If

        _Output.Data.Add(New Addin.TechnicalDataChain("Study 1"))

        Dim _End As Integer = _Data.Data.Count - 1

        Dim _Average As Decimal
        ' This is the first index where a whole shifted window fits. Size 10 with shift 2 gives
        ' 11. Math.Max keeps it at 0 when both settings are 0.
        Dim _Start As Integer = Math.Max((e.Selection_Window_Size + e.Selection_Shift) - 1, 0)
        Dim _Difference As Decimal

        Dim _From_Index As Integer = e.From_Point_Value_Index
        Dim _To_Index As Integer = e.To_Point_Value_Index
        Dim _Difference_Central_Type = e.Difference_Central_Type
        Dim _Difference_Point_Value_Index = e.Difference_Point_Value_Index
        Dim _Difference_Point_Value_Source = e.Difference_Point_Value_Source

        For i = _Start To _End
            Dim _Window_Data = DataHelper.GetSelectionData(e, _Data, i)
            'We need a minimum amount of data
            If Not _Window_Data Is Nothing AndAlso _Window_Data.Count > 0 AndAlso i - 1 >= 0 Then
                Dim _Window_Output = CalcPointDifferences(e, _Window_Data)
                _Average = CDec(DataHelper.CalcAverage(_Window_Output.Select(Function(n) CDbl(n)).ToList, e.Average_Type))
                Dim _Include As Boolean = True
                ' From_Current_Data_Point uses a bar counted back from the current one. For
                ' example, i = 20 with index 3 reads bar 17, and an index outside the series drops
                ' the point. From_First and From_last use the first or last bar of the whole
                ' series. From_Zero plots the average alone.
                Select Case _Difference_Central_Type
                    Case Signal_ProcessorInput.EnumDifference_Central_Type.From_Current_Data_Point
                        If i - _Difference_Point_Value_Index >= 0 AndAlso i - _Difference_Point_Value_Index <= _End Then
                            _Difference = _Data.Data(i - _Difference_Point_Value_Index).GetPricePointValue(_Difference_Point_Value_Source)
                        Else
                            _Include = False
                        End If
                    Case Signal_ProcessorInput.EnumDifference_Central_Type.From_First
                        _Difference = _Data.Data.First.GetPricePointValue(_Difference_Point_Value_Source)
                    Case Signal_ProcessorInput.EnumDifference_Central_Type.From_last
                        _Difference = _Data.Data.Last.GetPricePointValue(_Difference_Point_Value_Source)
                    Case Signal_ProcessorInput.EnumDifference_Central_Type.From_Zero
                        _Difference = 0
                End Select
                ' Points are dated by bar i, so skipped bars leave gaps rather than shifting later
                ' values.
                If _Include Then _Output.Data(0).Data.Add(New Addin.TechnicalOutputItem(_Difference + _Average, _Data.Data(i).Date))
            End If
        Next

        _Output.Data(0).Pen = e.Period_Color

        Return _Output

    End Function

    ''' <summary>
    ''' For each window position i starting at 1, the from point is Points(i - from index) and the
    ''' to point is Points(i - to index), and both must lie inside the window. For example, with
    ''' from index 1 and to index 0, at i = 3 the helper compares Points(2) with Points(3). The
    ''' difference is the to price minus the from price, times Difference_Factor.
    ''' </summary>
    Private Function CalcPointDifferences(Input As Signal_ProcessorInput, Points As List(Of Data.HistoricalDataPoint)) As List(Of Decimal)
        Dim _Output As New List(Of Decimal)
        Dim _Add_From As Boolean
        Dim _Add_To As Boolean
        Dim _From_Point As Data.HistoricalDataPoint
        Dim _To_Point As Data.HistoricalDataPoint
        Dim _From_Index As Integer = Input.From_Point_Value_Index
        Dim _To_Index As Integer = Input.To_Point_Value_Index
        For i = 1 To Points.Count - 1
            _From_Point = Nothing : _To_Point = Nothing
            If i - _From_Index >= 0 AndAlso i - _From_Index < Points.Count Then _From_Point = Points(i - _From_Index)
            If i - _To_Index >= 0 AndAlso i - _To_Index < Points.Count Then _To_Point = Points(i - _To_Index)
            If Not _From_Point Is Nothing AndAlso Not _To_Point Is Nothing Then
                ' The from filter runs first, and the to filter is checked only when the from
                ' point passes. The pair is kept only when both flags are true.
                Select Case Input.From_Point_Type
                    Case DataHelper.BullBearBehavior3OptionAny.Bearish
                        _Add_From = _From_Point.IsBearish
                    Case DataHelper.BullBearBehavior3OptionAny.Bullish
                        _Add_From = _From_Point.IsBullish
                    Case DataHelper.BullBearBehavior3OptionAny.Either
                        _Add_From = True
                End Select
                If _Add_From Then
                    Select Case Input.To_Point_Type
                        Case DataHelper.BullBearBehavior3OptionAny.Bearish
                            _Add_To = _To_Point.IsBearish
                        Case DataHelper.BullBearBehavior3OptionAny.Bullish
                            _Add_To = _To_Point.IsBullish
                        Case DataHelper.BullBearBehavior3OptionAny.Either
                            _Add_To = True
                    End Select
                End If
                ' The list follows window order and may be shorter than the window, or empty, when
                ' pairs are out of range or filtered out.
                If _Add_From AndAlso _Add_To Then _Output.Add((_To_Point.GetPricePointValue(Input.To_Point_Value_Source) - _From_Point.GetPricePointValue(Input.From_Point_Value_Source)) * Input.Difference_Factor)
            End If
        Next
        Return _Output
    End Function

End Class
