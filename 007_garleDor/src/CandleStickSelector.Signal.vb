' Turns each OHLC bar into a bullish or bearish signal when the candle a fixed number of bars
' earlier passes all four size bounds from CandleStickSelectorInput. GetData runs the input's
' IsValid, loads bars through e.garleDor.Data.OHLC, tests each candle and hands the collected
' signals to Process. When there are too few bars it returns the error without calling Process.
Imports garleDor.Addin
Imports garleDor.Enums
Imports garleDor.DataHelper

<Serializable()> _
Public NotInheritable Class CandleStickSelector
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim _info = New AddinClassInfo
            _info.Title = "[i] Candlestick Selector"
            _info.Description = "Provides buy /sell signals when specific candle properties meet criteria."
            _info.UniqueGUID = "EBDF5557-BEFE-471D-A6AD-F0666273D442"
            _info.AddinType = AddinClassInfo.EnumAddinType.Indicator
            _info.Released = New Date(2014, 2, 27)
            _info.QuickInfoURL = "http://www.help.example/datawarehouse/help/manual/05_working_with_platform/_strategies/strategy_reference/signals/20_Candlestick_Selector.htm"

            Return _info
        End Get
    End Property

    Public Function GetData(ByVal e As CandleStickSelectorInput) As SignalOutput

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
        Dim _data = e.garleDor.Data.OHLC(e)

        'variable specific validation
        Dim _count As Int32 = _data.Data.Count
        ' Needs more than Look_Back_Bars + 1 bars, so a look-back of 2 requires at least 4 bars; a
        ' shorter series returns only the error.
        If _count <= 0 OrElse _count <= e.Look_Back_Bars + 1 Then
            _output.Errors.Add("Data not ready!")
            GoTo BUILD_SIGNAL
        End If

        ' The candle tested sits Look_Back_Bars before the bar that gets the signal. With 10 bars
        ' and a look-back of 2, i runs from 2 to 9, so candles 0 to 7 are tested and signals land
        ' on bars 2 to 9.
        For i = e.Look_Back_Bars To _count - 1 Step 1
            Dim _dp = _data.Data(i - e.Look_Back_Bars)
            If MeetsMinimumCandleSize(_dp, e.Minimum_Candle_Size) AndAlso _
                MeetsMaximumCandleSize(_dp, e.Maximum_Candle_Size) AndAlso _
                MeetsMinimumBodySize(_dp, e.Minimum_Body_Size) AndAlso _
                MeetsMaximumBodySize(_dp, e.Maximum_Body_Size) Then

                ' Direction comes from the tested candle, not from the bar that receives the
                ' signal; any candle whose IsBullish is False yields a bearish signal.
                If _dp.IsBullish Then
                    _output.Data.Add(New SignalOutputItem(_data.Data(i), SignalOutputItem.EnumSignalType.BullishSignal))
                Else
                    _output.Data.Add(New SignalOutputItem(_data.Data(i), SignalOutputItem.EnumSignalType.BearishSignal))
                End If

            End If
        Next

' Reached by falling out of the loop; the not-ready jump above lands past this call, so Process
' never sees an incomplete scan.
PROCESS_SIGNAL:
        Process(_output, e)

BUILD_SIGNAL:
        Return _output

    End Function

End Class
