' Computes MACD, which is a fast moving average minus a slow one over the same prices, plus a
' trigger line that is a moving average of the MACD itself. MACDSharedInput holds the three
' periods, the price field and the average type. MACDSharedIndicator.GetData builds both lines
' from a HistoricalDataPointChain and records an error instead of data when a step yields nothing.
Imports garleDor.Addin
Imports garleDor.Data

Public Class MACDSharedInput
    Inherits GenericTechincalInput

    Public Enum EnumMACDSignalTrigger
        MACD_Crossing_Zero
        MACD_Moving_Average_Crosses
        MACD_Above_Below_Zero
    End Enum
    Friend Enum EnumMACDIndicator
        All
        MACD_Indicator
        Trigger_Indicator
    End Enum

    ''' <summary>
    ''' Determines when to trigger a WELL and a BAD option  
    ''' </summary>
    Public Property Signal_Source As EnumMACDSignalTrigger = EnumMACDSignalTrigger.MACD_Moving_Average_Crosses
    Public Property Fast_Period As Integer = 12
    Public Property Slow_Period As Integer = 26
    Public Property Signal_Period As Integer = 9
    Public Overridable Property Price_Type As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Typical
    Public Property Moving_Average_Type As DataHelper.MovingAverageList = DataHelper.MovingAverageList.Ema
    ''' <summary>
    ''' Chooses which of the two chains GetData attaches to the output; both are calculated either
    ''' way.
    ''' </summary>
    Friend Property MACDIndicator As EnumMACDIndicator = EnumMACDIndicator.All
End Class
Public NotInheritable Class MACDSharedIndicator
    Public Shared Function GetData(e As MACDSharedInput, h As HistoricalDataPointChain) As TechnicalOutput
        Dim t As New TechnicalOutput
        If h.IsDataReady Then
            ' Strictly more points than the longer period are required: with 12 and 26 that means
            ' at least 27 points. With fewer points, an empty output with no error is returned.
            If h.Data.Count > Math.Max(e.Slow_Period, e.Fast_Period) Then 'Needs to hold at least the Slow_Period for the moving average
                Dim oTCMACD As New TechnicalDataChain("MACD")
                Dim oTCTrigger As New TechnicalDataChain("Trigger")
                ' Chains are attached before they are filled and are filled in place further down.
                Select Case e.MACDIndicator
                    Case MACDSharedInput.EnumMACDIndicator.All
                        t.Data.Add(oTCMACD)
                        t.Data.Add(oTCTrigger)
                    Case MACDSharedInput.EnumMACDIndicator.MACD_Indicator
                        t.Data.Add(oTCMACD)
                    Case MACDSharedInput.EnumMACDIndicator.Trigger_Indicator
                        t.Data.Add(oTCTrigger)
                End Select

                ' Each average is computed on its own copy of the input, with Period set to the
                ' wanted length.
                Dim e2 As MACDSharedInput = e.Copy
                e2.Period = e.Slow_Period 'Get the Slow_Period moving average
                Dim x As TechnicalOutput = DataHelper.GetMovingAverageLine(e2, h, e2.Moving_Average_Type)
                If Not x.Data.Any Then
                    t.Errors.Add("No data")
                    Return t
                End If

                Dim e3 As MACDSharedInput = e.Copy
                e3.Period = e.Fast_Period 'Get the Fast_Period moving average
                Dim x2 As TechnicalOutput = DataHelper.GetMovingAverageLine(e3, h, e3.Moving_Average_Type)
                If Not x2.Data.Any Then
                    t.Errors.Add("No data")
                    Return t
                End If
                Dim x2_Chain As TechnicalDataChain = x2.Data(0) 'Fast_Period moving average
                Dim x_Chain As TechnicalDataChain = x.Data(0) 'Slow_Period moving average
                Dim oValue As Double = 0
                ' Aligns the two chains by the period difference. With 26 and 12 this is 14, so
                ' slow item t1 pairs with fast item t1+14, and each MACD value takes the slow
                ' item's date.
                Dim lAddNumberToRemove As Integer = e2.Period - e3.Period  'Used to get in sync  since the slow is 26 and the fast is 12     
                'Fast_Period -(minus) Slow_Period = MACD
                For t1 As Integer = 0 To x_Chain.Data.Count - 1
                    oValue = x2_Chain.Data(t1 + lAddNumberToRemove).Value - x_Chain.Data(t1).Value
                    oTCMACD.Data.Add(New TechnicalOutputItem(oValue, x_Chain.Data(t1).Date))
                Next

                'Calculate the MACD single line (signal, trigger, average, smoothing)
                'Average = EMA(MACD, Signal_period)
                e2 = e.Copy
                e2.Period = e.Signal_Period

                Dim hpc As New HistoricalDataPointChain
                ' Wraps each MACD value as a price point with every price field equal to it, so
                ' the average reads the MACD value whatever Price_Type is set.
                oTCMACD.Data.ToList.ForEach(Sub(item) hpc.Add(New HistoricalDataPoint(item.Value, item.Value, item.Value, item.Value, item.Value, item.Date)))
                x = DataHelper.GetMovingAverageLine(e2, hpc, e2.Moving_Average_Type)
                If Not x.Data.Any Then
                    t.Errors.Add("No data")
                    Return t
                End If
                oTCTrigger.Data.AddRange(x.Data(0).Data)

                'Add the renderer
                t.Data(0).Pen = e.Period_Color
            End If
        Else
            ' Nothing is calculated until the chain reports its data as ready.
            t.Errors.Add("Data not ready!")
        End If

        Return t
    End Function

End Class
