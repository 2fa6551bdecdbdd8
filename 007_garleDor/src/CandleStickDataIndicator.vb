''' <summary>
''' Builds a line from the OHLC bars for the input, one value per bar. Each value is either that
''' bar's chosen price or, with averaging on, an average of that price over a window of bars
''' selected around the bar. The values go into a single "Values" chain drawn with the input's pen.
''' If the data is not ready, the result holds only an error and no chain. GetData forwards to the
''' shared GetDataShared, so the calculation can also run without an instance.
''' </summary>
Public Class CandleStickDataIndicator
    Inherits Addin.TechnicalBase

    Private _AddinInfo As Addin.AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo

        Get
            ' The info object is built on the first read and cached in the field, so later reads
            ' return the same instance.
            If _AddinInfo Is Nothing Then
                Me._AddinInfo = New Addin.AddinClassInfo With {.Title = "[i] Candle Stick Data",
                                                               .Description = "Extracts various data from candle sticks i.e highs, lows etc.",
                                                               .UniqueGUID = "D20D26E0-4A1E-42FF-9F68-BA216708B5EB",
                                                               .Tag = "",
                                                               .UpdateURLFolder = "http://www.addinvendor.example/Install/AppFiles/",
                                                               .ChartType = Addin.AddinClassInfo.EnumChartType.Own_Panel,
                                                               .AddinType = Addin.AddinClassInfo.EnumAddinType.Technical_Study,
                                                               .Released = New Date(2017, 7, 4),
                                                               .Version = "1.0"}

            End If
            Return Me._AddinInfo
        End Get

    End Property

    Public Function GetData(e As CandleStickDataIndicatorInput) As Addin.TechnicalOutput
        Return GetDataShared(e)
    End Function

    Friend Shared Function GetDataShared(e As CandleStickDataIndicatorInput) As Addin.TechnicalOutput

        'Get data
        Dim _Data As Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)

        Dim _Output As New Addin.TechnicalOutput
        ' When the data is not ready, no chain is added, so callers must check Errors before
        ' indexing Data(0).
        If _Data.IsDataReady Then

            Dim _Price_Type = e.Price_Type
            _Output.Data.Add(New Addin.TechnicalDataChain("Values"))

            Dim _Point As Data.HistoricalDataPoint
            With _Output.Data(0)

                Dim _Data_In_Window As List(Of Data.HistoricalDataPoint)
                Dim _Calculation_Type As Enums.EnumMathAverageType = e.Calculation_Type
                Dim _Average As Double

                For i = 0 To _Data.Data.Count - 1
                    _Point = _Data.Data(i)
                    ' With averaging on, a bar whose selected window is empty emits nothing, so
                    ' the output can be shorter than the bar list. Without averaging, every bar
                    ' emits exactly one point.
                    If e.Apply_Math_Average Then
                        _Data_In_Window = DataHelper.GetSelectionData(e, _Data, i)
                        If _Data_In_Window.Any Then
                            ' Prices are converted to Double for CalcAverage, and the result is
                            ' turned back into Decimal when the item is created.
                            _Average = DataHelper.CalcAverage(_Data_In_Window.Select(Function(o) CDbl(o.GetPricePointValue(_Price_Type))), _Calculation_Type)
                            .Data.Add(New Addin.TechnicalOutputItem(CDec(_Average), _Point.Date))
                        End If
                    Else
                        .Data.Add(New Addin.TechnicalOutputItem(_Point.GetPricePointValue(_Price_Type), _Point.Date))
                    End If
                Next

            End With

            ' The pen is assigned only after all items are added, and only on the ready path.
            _Output.Data(0).Pen = e.Period_Color

        Else

            _Output.Errors.Add("Data not ready!")

        End If

        Return _Output

    End Function

End Class
