' Scans an OHLC chain bar by bar and emits a signal item at each bar whose history window passes a
' statistical test on candle shape or bar-to-bar direction. GetData first rejects invalid input.
' It then uses the chain overload of Validate to check that the chain is longer than window plus
' shift. For each index it takes a selection from DataHelper.GetSelectionData, optionally keeps
' only bullish or bearish candles, and hands the result to the list overload of Validate. That
' overload turns the candles into numbers with GetObservations, reduces them with
' DataHelper.CalcAverage and compares the result with the input's target through
' CommonShared.CompareValues; matching bars are collected into a SignalOutput and passed to
' Process.
Imports garleDor.Addin
Imports garleDor.Data

Imports garleDor.Abstracts

#Region "Settings"

''' <summary>
''' Marked Serializable so instances can go through .NET serialization, and NotInheritable so the
''' GetData and Validate logic cannot be overridden by subclasses.
''' </summary>
<Serializable>
Public NotInheritable Class MicrostructureAnalysis
    Inherits LocalSignalBase

#Region "Base"

#Region "Contructor"

#End Region


#Region "Stateless"

    ''' <summary>
    ''' Decides whether one selection of candles meets the input's target. It returns False rather
    ''' than throwing whenever the observations cannot be built, are empty, or the reduction or
    ''' comparison fails, so callers only ever see a yes or no.
    ''' </summary>
    Private Function Validate(e As MicrostructureAnalysisInput, data As List(Of HistoricalDataPoint)) As Boolean

        Try

            ' An observation type not handled in GetObservations leaves this Nothing, so the Any
            ' call below throws and the Catch turns that into False.
            Dim valueList = GetObservations(e.Observation_Type, data)
            ' A selection of one candle gives no values for the bar-to-bar types, because they
            ' skip the first element, so such a selection always fails here.
            If Not valueList.Any() Then
                Return False
            End If

            ' Values are widened to Double before averaging. For example, with flags 1, 0, 1 and a
            ' plain mean, 0.667 would be compared against Target_Value with whatever operator
            ' Target_Value_Operator names.
            Dim validationResult = CommonShared.CompareValues(DataHelper.CalcAverage(valueList.Select(Function(x) CDbl(x)).ToList, e.Calculation_Type), e.Target_Value_Operator, e.Target_Value)

            Return validationResult

        Catch ex As Exception

        End Try
        ' Reached only after an exception was caught above, such as a division by a zero FullSize
        ' during conversion, so any failure counts as not meeting the target.
        Return False
    End Function

    ''' <summary>
    ''' Builds the list that Validate averages. The first four types give one ratio per candle, so
    ''' the list is as long as the input. Every other type compares each candle with the one before
    ''' it and gives a 1 or 0 flag, so the list is one shorter and its average is the share of pairs
    ''' that met the condition. Unlisted types return Nothing.
    ''' </summary>
    Private Shared Function GetObservations(Observation_Type As MicrostructureAnalysisInput.EnumObservationType, data As List(Of HistoricalDataPoint)) As List(Of Decimal)

        Dim valueList As List(Of Decimal) = Nothing

        Select Case Observation_Type
            Case MicrostructureAnalysisInput.EnumObservationType.Candle_Body_To_Full_Size_Ratio
                ' Body size as a fraction of the full candle range; a candle with a range of 4 and
                ' a body of 1 gives 0.25.
                valueList = data.Select(Function(x) CDec(x.BodySize / x.FullSize)).ToList
            Case MicrostructureAnalysisInput.EnumObservationType.Candle_Body_Mid_Point_Relative_To_Full_Size
                ' Sums the body midpoint and the High, then divides by FullSize. For example, a
                ' BodyMidPoint of 10.5, a High of 12 and a FullSize of 2 give 11.25.
                valueList = data.Select(Function(x) CDec((x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyMidPoint) + x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.High)) / x.FullSize)).ToList
            Case MicrostructureAnalysisInput.EnumObservationType.Candle_Body_Highs_Relative_To_Full_Size
                ' Same shape as the previous case, with the body high in place of the body
                ' midpoint, added to the High and divided by FullSize.
                valueList = data.Select(Function(x) CDec((x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyHigh) + x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.High)) / x.FullSize)).ToList
            Case MicrostructureAnalysisInput.EnumObservationType.Candle_Body_Lows_Relative_To_Full_Size
                ' Same shape again, with the body low added to the High and divided by FullSize.
                valueList = data.Select(Function(x) CDec((x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyLow) + x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.High)) / x.FullSize)).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Lower_Lows_Percentage
                ' Skip(1) starts at the second candle so every element has a predecessor; the
                ' predecessor is found with IndexOf, which returns the first matching element and
                ' scans the list on every call.
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    ' Comparisons are strict, so equal values count as
                                                    ' 0. Lows of 5, 4, 4, 3 give flags 1, 0, 1.
                                                    If previous.Low > x.Low Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Lower_Lows_Lower_Highs_Percentage

                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    ' Both conditions must hold on the same pair: a
                                                    ' candle that only makes a lower low, or only a
                                                    ' lower high, scores 0.
                                                    If previous.Low > x.Low AndAlso previous.High > x.High Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Higher_Highs_Higher_Lows_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    ' The mirror of the previous case: the candle must
                                                    ' exceed its predecessor on both Low and High.
                                                    If previous.Low < x.Low AndAlso previous.High < x.High Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Higher_Highs_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    If previous.High < x.High Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Higher_Lows_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    If previous.Low < x.Low Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Lower_Highs_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    If previous.High > x.High Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Lower_Mid_Points_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    ' Uses the MidPoint price point of each candle, as
                                                    ' returned by GetPricePointValue, rather than the
                                                    ' body midpoint used further down.
                                                    If previous.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.MidPoint) > x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.MidPoint) Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Higher_Mid_Points_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    If previous.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.MidPoint) < x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.MidPoint) Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Higher_Body_Mid_Points_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    ' These body-based cases compare the price point
                                                    ' named by BodyMidPoint, BodyLow or BodyHigh, so
                                                    ' they follow candle bodies rather than wicks.
                                                    If previous.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyMidPoint) < x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyMidPoint) Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Lower_Body_Mid_Points_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    If previous.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyMidPoint) > x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyMidPoint) Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Higher_Body_Lows_Points_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    If previous.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyLow) < x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyLow) Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Higher_Body_Highs_Points_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    If previous.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyHigh) < x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyHigh) Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Lower_Body_Highs_Points_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    If previous.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyHigh) > x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyHigh) Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

            Case MicrostructureAnalysisInput.EnumObservationType.Lower_Body_Lows_Points_Percentage
                valueList = data.Skip(1).Select(Function(x) As Decimal
                                                    Dim previous = data(data.IndexOf(x) - 1)
                                                    If previous.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyLow) > x.GetPricePointValue(HistoricalDataPoint.EnumPricePointType.BodyLow) Then
                                                        Return 1
                                                    Else
                                                        Return 0
                                                    End If
                                                End Function).ToList

        End Select

        ' Returns Nothing when no case matched, which the caller relies on its Try block to
        ' absorb.
        Return valueList
    End Function

#End Region

#End Region

#Region "ManualInput"

    ''' <summary>
    ''' A fresh AddinClassInfo is built on every read, which describes the class as a Signal add-in
    ''' with its title, description, identifier, version and help link.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Dim rv As New AddinClassInfo With {.Title = "[i] Candle Micro-Structure Analysis", .Description = "Provides statistical analysis observations of candle properties."}

            rv.UniqueGUID = "527498C7-75BF-4EA5-A65D-84E2F225962E"
            rv.AddinType = AddinClassInfo.enumAddinType.Signal
            rv.Released = New Date(2017, 3, 3)
            rv.Version = CStr(1)
            rv.QuickInfoURL = "http://www.tradingdesk.example/datawarehouse/help/manual/05_working_with_tradingdesk/_strategies/strategy_reference/signals/20_Candle_Microstructure_Analysis.htm"

            Return rv
        End Get
    End Property
    ''' <summary>
    ''' Produces the signal output for one input. Errors are reported in outData.Errors instead of
    ''' being thrown, and an early return gives an output with no data items.
    ''' </summary>
    Public Function GetData(ByVal e As MicrostructureAnalysisInput) As SignalOutput
        Dim outData As New SignalOutput

        If Not e.IsValid Then
            ' Clearing first means the output carries only the input's own errors.
            outData.Errors.Clear()
            outData.Errors.Add(e.Errors)
            ' Ensures an invalid input never comes back without at least one error message, even
            ' when the input recorded none.
            If Not outData.Errors.HasErrors Then
                outData.Errors.Add("Check input")
            End If
            Return outData
        End If

        Dim data = e.garleDor.Data.OHLC(e)
        ' Resolves to the HistoricalDataPointChain overload by argument type, since Visual Basic
        ' names ignore case; it only checks that the chain is long enough.
        If Not validate(e, data) Then
            outData.Errors.Add("Data not ready!")
            Return outData
        End If
        Dim length = data.Data.Count

        Dim coll As New List(Of Decimal)

        ' Every bar index is tried, so a bar can emit at most one item and bars are added in chain
        ' order.
        For i = 0 To length - 1 ' [i] desing loop

            ' check for condition in the past (has occured if true)

            Dim historySelection As List(Of HistoricalDataPoint) = DataHelper.GetSelectionData(e, data, i)

            ' Bars whose selection comes back empty are skipped rather than failing the whole run.
            If Not historySelection.Any Then
                Continue For
            End If

            ' Only the Bullish and Bearish options filter; any other value of the option leaves
            ' the selection whole. Filtering can empty the selection, which then fails in
            ' Validate.
            Select Case e.Section_Type_Filter
                Case DataHelper.BullBearBehavior3OptionAny.Bullish
                    historySelection = historySelection.Where(Function(x) x.IsBullish).ToList
                Case DataHelper.BullBearBehavior3OptionAny.Bearish
                    historySelection = historySelection.Where(Function(x) x.IsBearish).ToList
            End Select
            ' Resolves to the list overload, so this is where the statistical test for bar i runs.
            If Not validate(e, historySelection) Then
                Continue For
            End If

            Dim data1 = data.Data(i)

            ' The emitted item pairs the bar at index i itself with the input's configured
            ' signals, not with any bar from the selection.
            outData.Data.Add(New SignalOutputItem(data1, e.Signals))

        Next i

        ' Runs only after all bars have been checked, so Process sees the full set of matches.
        Process(outData, e)

        Return outData
    End Function

    ''' <summary>
    ''' Requires strictly more bars than the window size plus the shift; with a window of 20 and a
    ''' shift of 1, a chain needs at least 22 bars.
    ''' </summary>
    Private Function Validate(e As MicrostructureAnalysisInput, ByVal data As HistoricalDataPointChain) As Boolean
        Dim result = data.Data.Count > e.Selection_Window_Size + e.Selection_Shift
        Return result
    End Function

#End Region

End Class
#End Region
