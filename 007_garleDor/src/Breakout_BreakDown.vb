' Produces buy or sell signals when a candle's chosen price crosses a level taken from a selection
' of earlier price points. GetData validates the input, loads the OHLC chain, and then walks the
' candles in order. For each candle, DataHelper.GetSelectionData supplies the points that set the
' level, which is their maximum or minimum plus an offset. The candle's chosen price is then
' compared with that level. Any matches are added as signal items, and the output is then passed
' to Process.
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Enums
Imports garleDor.DataHelper
Imports garleDor.Interfaces
Imports System.ComponentModel.DataAnnotations

<Serializable> Public NotInheritable Class Breakout_BreakDown
    Inherits LocalSignalBase
    Public Overrides ReadOnly Property AddinInfo As garleDor.Addin.AddinClassInfo
        Get
            Return New garleDor.Addin.AddinClassInfo With {
                .Title = "[i] Break Outs and Downs",
                .Description = "Signals buy or sell based on break out or down of specified price levels.",
                .UniqueGUID = "09507E40-9EF8-4733-9E9E-16817C71BC59",
                .AddinType = AddinClassInfo.EnumAddinType.LocalSignalModule,
                .Released = New Date(2015, 10, 3),
                .QuickInfoURL = "http://www.garledor.example/datawarehouse/help/manual/05_working_with_garledor/_strategies/strategy_reference/signals/20_Break_Outs_and_Downs.htm"
            }
        End Get
    End Property
    Public Function GetData(ByVal e As BreakoutBreakDownInput) As garleDor.Addin.SignalOutput
        Dim output As New garleDor.Addin.SignalOutput
        ' Invalid input returns at once with the input's errors copied, and Process does not run.
        ' If validation failed without recording a message, "Check input" is added so the caller
        ' still gets a reason.
        If Not e.IsValid() Then
            With output.Errors
                .Clear()
                .Add(e.Errors)
                If Not .HasErrors Then .Add("Check input")
            End With
            Return output
        End If
        Dim FHistdpc As garleDor.Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        ' With fewer points than Selection_Shift plus Selection_Window_Size, no signals are
        ' produced, but Process still runs on the empty output.
        If FHistdpc.Data.Count >= (e.Selection_Shift + e.Selection_Window_Size) Then
            ' Counter runs from 0 to Count minus (Selection_Shift + 1). For example, 10 points
            ' with a shift of 2 give counters 0 to 7.
            Dim Loops As Integer = FHistdpc.Data.Count - (e.Selection_Shift + 1)
            Dim isLevelAbove As Boolean = (e.Level = DataHelper.EnumLevelAboveBelowType.Above)
            Dim Selection_Candle_Type As garleDor.Data.HistoricalDataPoint.EnumPricePointType = e.Candle
            For Counter As Integer = 0 To Loops
                Dim FPoints As List(Of garleDor.Data.HistoricalDataPoint) = DataHelper.GetSelectionData(e, FHistdpc, Counter)
                ' An empty selection is skipped, because Max and Min throw on an empty sequence.
                If FPoints.Any = True Then
                    Dim FActPoint As garleDor.Data.HistoricalDataPoint = FHistdpc.Data(Counter)
                    Dim SelectedPointLevel As Decimal

                    ' For example, a highest selected price of 105 with an offset of 0.5 gives a
                    ' level of 105.5.
                    If e.Selection_Price_Point_Limit = EnumMaxMinType.Max Then
                        SelectedPointLevel = FPoints.Max(Function(p) p.GetPricePointValue(e.Selection_Price_Point)) + e.Selection_Price_Offset
                    Else
                        SelectedPointLevel = FPoints.Min(Function(p) p.GetPricePointValue(e.Selection_Price_Point)) + e.Selection_Price_Offset
                    End If

                    Dim ActpointValue As Decimal = FActPoint.GetPricePointValue(Selection_Candle_Type)
                    Dim IsLevelValid As Boolean

                    ' Both comparisons are strict, so a price exactly on the level gives no
                    ' signal.
                    If isLevelAbove = True Then
                        IsLevelValid = ActpointValue > SelectedPointLevel
                    Else
                        IsLevelValid = ActpointValue < SelectedPointLevel
                    End If

                    If IsLevelValid = True Then
                        output.Data.Add(New garleDor.Addin.SignalOutputItem(FActPoint, e.Signals))
                    End If
                End If
            Next
        End If
        Process(output, e)
        Return output
    End Function
End Class
