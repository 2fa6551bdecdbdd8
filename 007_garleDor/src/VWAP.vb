Public NotInheritable Class VWAP
    Inherits Addin.TechnicalBase

    Private _AddinInfo As Addin.AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo

        Get
            If _AddinInfo Is Nothing Then
                Me._AddinInfo = New Addin.AddinClassInfo With {.Title = "[i] VWAP",
                                                               .Description = "Volume-Weighted Average Price (VWAP)",
                                                               .UniqueGUID = "C4E22BB3-1F47-4878-B2FE-3245E653D653",
                                                               .Tag = "",
                                                               .UpdateURLFolder = "http://www.addinvendor.example/Install/AppFiles/",
                                                               .ChartType = Addin.AddinClassInfo.EnumChartType.Own_Panel,
                                                               .AddinType = Addin.AddinClassInfo.EnumAddinType.Technical_Study,
                                                               .Released = New Date(2017, 2, 6),
                                                               .Version = "1.0"}
            End If
            Return Me._AddinInfo
        End Get

    End Property

    Public Function GetData(e As VWAPInput) As Addin.TechnicalOutput
        Return GetDataShared(e)
    End Function

    ''' <summary>
    ''' Cumulative VWAP from the first bar of the chain. The sums start at zero and are never reset
    ''' inside the loop, so each point covers every earlier bar.
    ''' </summary>
    Friend Shared Function GetDataShared(e As VWAPInput) As Addin.TechnicalOutput

        'Get data
        Dim _Data As Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)

        Dim _Output As New Addin.TechnicalOutput

        Dim _Kalman_UpDown As New VerySimpleKalman.Kalman1D

        If _Data.IsDataReady Then

            Dim _Chain As New Addin.TechnicalDataChain("Values")

            Dim _VWAP As Decimal

            Dim _SumVolume As Decimal
            Dim _SumDayPriceVolume As Decimal

            Dim _DataPoint As Data.HistoricalDataPoint

            For i = 0 To _Data.Data.Count - 1

                _DataPoint = _Data.Data(i)

                _SumVolume += CDec(_DataPoint.Volume)
                ' Typical price times volume: high 12, low 9 and close 9 give 10, and with volume
                ' 100 this adds 1000.
                _SumDayPriceVolume += _DataPoint.Volume * ((_DataPoint.High + _DataPoint.Low + _DataPoint.Close) / 3)

                'VWAP = SUMPRODUCT(typical price, volume) / SUM(volume)
                'The typical price is (High + Low + Close) / 3
                'SUMPRODUCT is the sum of products. It multiplies corresponding components in the given arrays, 
                'typically p1 and p2, and then sums those products to calculate/return the singular value.

                If _SumVolume = 0 Then Continue For

                _VWAP = _SumDayPriceVolume / _SumVolume

                ' Each bar emits the running value. Bars (typical 10, volume 100) and (13, 200)
                ' give 1000, then (1000 + 2600) / 300 = 12. While cumulative volume is still zero,
                ' the bar is skipped and no point is emitted.
                _Chain.Data.Add(New Addin.TechnicalOutputItem(_VWAP, _DataPoint.Date))

            Next

            _Output.Data.Add(_Chain)
            _Output.Data(0).Pen = e.Period_Color

        Else

            _Output.Errors.Add("Data not ready!")

        End If

        _Data = Nothing

        Return _Output

    End Function

End Class
