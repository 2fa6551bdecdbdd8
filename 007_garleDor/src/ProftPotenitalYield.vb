' Marks each bar whose recent price range, compared by a configured operator against one ATR
' value, meets the condition. GetData rejects invalid input, loads the OHLC chain and checks that
' it holds enough bars. It computes the ATR once for the whole chain. For every bar it then takes
' a selection window, optionally keeps only bullish or bearish bars, and compares the selection's
' highest high minus lowest low with that ATR. Matching bars become output items, and Process runs
' on the finished response.
Imports System 
Imports garleDor.Abstracts
Imports garleDor.Addin 
Imports garleDor.Enums
Imports garleDor.Data
Imports garleDor.Attributes
Imports garleDor.Interfaces 

<Serializable()> Public NotInheritable Class ProftPotenitalYield
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo With {
              .Title = "[i] Profit Yield Potential",
              .Description = "Compares ATR to previous yields. This comparison can be used to determine if market is worth trading.",
              .UniqueGUID = "9BD330AA-2336-4D19-83E3-7159A3CDD2C7",
              .AddinType = AddinClassInfo.EnumAddinType.ChartIndicator,
              .Released = New Date(2017, 03, 3),
              .Version = 1,
              .QuickInfoURL = "http://docs.example/help/manual/05_working_with_the_platform/_strategies/strategy_reference/signals/20_Profit_Yield_Potential.htm"
          }
        End Get
    End Property
    Public Function GetData(ByVal e As ProftPotenitalYieldInput) As SignalOutput
        Dim Response As New SignalOutput
        ' Errors carried by the input replace any already in the response, and a generic message
        ' is added only when the input supplied none.
        If e.IsValid = False Then
            Response.Errors.Clear()
            Response.Errors.Add(e.Errors)
            If Response.Errors.HasErrors = False Then
                Response.Errors.Add("Check input")
            End If
            Return (Response)
        End If

        Dim _PriceSeries As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        ' Failing this check ends the call with an error and no data.
        If IsDataReady(e, _PriceSeries) = False Then
            Response.Errors.Add("Data not ready!")
            Return Response
        End If

        Dim ChainSize As Integer = _PriceSeries.Data.Count()
        Dim EndIDX As Integer = ChainSize - 1
        Dim cItem As HistoricalDataPoint
        Dim _Selection As List(Of HistoricalDataPoint)
        Dim _Values As New List(Of Decimal)
        ' A single ATR from the whole chain is the threshold for every bar, so each bar is
        ' compared with the same value.
        Dim ATR_Val As Decimal = GetATR(e, _PriceSeries)
        For i As Integer = 0 To EndIDX
            _Selection = DataHelper.GetSelectionData(e, _PriceSeries, i)
            If _Selection.Any Then
                ' Any filter option other than Bullish or Bearish leaves the selection unfiltered.
                Select Case e.Section_Type_Filter
                    Case DataHelper.BullBearBehavior3OptionAny.Bullish
                        _Selection = _Selection.Where(Function(x) x.IsBullish).ToList
                    Case DataHelper.BullBearBehavior3OptionAny.Bearish
                        _Selection = _Selection.Where(Function(x) x.IsBearish).ToList
                End Select
                ' For example, a selection with max High 105 and min Low 98 gives 7, which is
                ' compared with the ATR through the chosen operator.
                If IsTarget(e, _Selection, ATR_Val) Then
                    cItem = _PriceSeries.Data(i)
                    Response.Data.Add(New SignalOutputItem(cItem, e.Signals))
                End If
            End If
        Next i
        Process(Response, e)
        Return Response
    End Function
    Private Shared Function GetObservationValue(ByVal Observation_Type As ProftPotenitalYieldInput.EnumYeildObservationType, ByVal Selection As List(Of HistoricalDataPoint)) As Decimal

        Select Case Observation_Type
            Case ProftPotenitalYieldInput.EnumYeildObservationType.Highest_Minus_Lowest_Point
                ' High and low may come from different bars in the selection.
                Return (Selection.Max(Function(x) x.High) - Selection.Min(Function(x) x.Low))
        End Select

    End Function

#Region "Is Target"
    ''' <summary>
    ''' Any exception raised while computing or comparing counts as no match; for example, Max on a
    ''' selection emptied by the bullish or bearish filter.
    ''' </summary>
    Private Function IsTarget(ByVal e As ProftPotenitalYieldInput, ByVal ChainSelection As List(Of HistoricalDataPoint), ByVal SelectionValue As Decimal) As Boolean
        Try
            Return CommonShared.CompareValues(GetObservationValue(e.Observation_Type, ChainSelection), e.Target_Value_Operator, SelectionValue)
        Catch ex As Exception
            'do nothing
        End Try
        Return False
    End Function
#End Region

    Private Function IsDataReady(ByVal e As ProftPotenitalYieldInput, ByVal PointChain As HistoricalDataPointChain) As Boolean
        ' Strictly greater, so a window of 20 with a shift of 2 needs at least 23 bars.
        Return PointChain.Data.Count > e.Selection_Window_Size + e.Selection_Shift
    End Function

    ''' <summary>
    ''' Copies the input's ATR options into a settings object, and DataHelper computes the ATR from
    ''' those settings and the chain.
    ''' </summary>
    Friend Shared Function GetATR(ByVal e As ProftPotenitalYieldInput, ByVal h As Data.HistoricalDataPointChain) As Decimal
        Return DataHelper.GetATR(New A.ATRBasedConstraintSettings With {
       .Absolute_Size = e.ATR_Absolute_Size,
       .Selection_Method = e.ATR_Size_Selection_Method,
       .ATR_Type = e.ATR_Type,
       .Average_True_Range_Factor = e.ATR_Factor,
       .Maximum = e.ATR_Maximum_Size,
       .Minimum = e.ATR_Minimum_Size
       }, h)
    End Function
End Class
