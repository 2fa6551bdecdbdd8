' Calculates Fisher transform series over a rolling high-low window of historical bars.
' FisherSharedInput supplies the price point, the window length and which of the Fisher, trigger
' or value lines to emit. FisherTransformCalculator.GetData walks the bars once from index Period
' onward, carrying the smoothed value and the Fisher value forward in arrays, so each bar depends
' on the one before. Chains are added before the loop, so their positions decide where each bar's
' values go: 0 for a single line, or 0 to 2 for All.
Imports garleDor
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Abstracts
Imports System.ComponentModel.DataAnnotations
Imports System.Windows.Media

Public Class FisherSharedInput
    Inherits GenericTechincalInput

    ''' <summary>
    ''' Defaults are the median price, a 10-bar window and only the Fisher line.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Price_Type = HistoricalDataPoint.EnumPricePointType.Median
        Transform_Target = EnumFisherTransformTarget.Historical_Prices
        FisherIndicator = EnumFisherIndicator.Fisher_Indicator
        Period = 10
    End Sub

    ''' <summary>
    ''' All adds three chains in the order Fisher, Trigger, Value; each other member adds one chain
    ''' at position 0.
    ''' </summary>
    Friend Enum EnumFisherIndicator As Integer
        All = 0
        Fisher_Indicator = 1
        Trigger_Indicator = 2
        Value_Indicator = 3
    End Enum

    Public Enum EnumFisherTransformTarget As Integer
        Historical_Prices
    End Enum

    Private _Price_Type As HistoricalDataPoint.EnumPricePointType
    Public Overridable Property Price_Type() As HistoricalDataPoint.EnumPricePointType
        Get
            Return _Price_Type
        End Get
        Set(ByVal value As HistoricalDataPoint.EnumPricePointType)
            _Price_Type = value
        End Set
    End Property

    Private _Transform_Target As EnumFisherTransformTarget
    Public Property Transform_Target() As EnumFisherTransformTarget
        Get
            Return _Transform_Target
        End Get
        Set(ByVal value As EnumFisherTransformTarget)
            _Transform_Target = value
        End Set
    End Property

    Private _FisherIndicator As EnumFisherIndicator
    Friend Property FisherIndicator() As EnumFisherIndicator
        Get
            Return _FisherIndicator
        End Get
        Set(ByVal value As EnumFisherIndicator)
            _FisherIndicator = value
        End Set
    End Property

End Class

Namespace Global.Calculations
Friend Class FisherTransformCalculator

    ''' <summary>
    ''' Calculates the various fisher transforms to fixed price or hist prices.
    ''' </summary>
    Public Shared Function GetData(e As garleDor.FisherSharedInput) As garleDor.Addin.TechnicalOutput
        Dim Data As garleDor.Data.HistoricalDataPointChain
        Data = e.garleDor.Data.OHLC(e)
        Dim Result As New garleDor.Addin.TechnicalOutput
        If Data.IsDataReady Then
            ' At least Period + 1 bars are required; with fewer, the result has no series and no
            ' error.
            If Data.Data.Count > e.Period Then
                ' These arrays are index-aligned with the bars; slots below Period stay zero and
                ' act as the previous values for the first computed bar.
                Dim fish(Data.Data.Count - 1) As Double
                Dim value1(fish.Length) As Double
                Dim value2(fish.Length) As Double
                Select Case e.FisherIndicator
                    Case garleDor.FisherSharedInput.EnumFisherIndicator.All
                        Result.Data.Add(New garleDor.Addin.TechnicalDataChain("Fisher"))
                        Result.Data.Add(New garleDor.Addin.TechnicalDataChain("Trigger"))
                        Result.Data.Add(New garleDor.Addin.TechnicalDataChain("Value"))
                    Case garleDor.FisherSharedInput.EnumFisherIndicator.Fisher_Indicator
                        Result.Data.Add(New garleDor.Addin.TechnicalDataChain("Fisher"))
                    Case garleDor.FisherSharedInput.EnumFisherIndicator.Trigger_Indicator
                        Result.Data.Add(New garleDor.Addin.TechnicalDataChain("Trigger"))
                    Case garleDor.FisherSharedInput.EnumFisherIndicator.Value_Indicator
                        Result.Data.Add(New garleDor.Addin.TechnicalDataChain("Value"))
                End Select
                Dim r As Integer
                Dim maxLine As Double, minLine As Double
                Dim x As garleDor.Data.HistoricalDataPoint
                For loopIndex As Integer = e.Period To Data.Data.Count - 1
                    x = Data.Data(loopIndex)
                    r = loopIndex - e.Period
                    ' The window is the Period bars before the current one, excluding it: with
                    ' Period 10 and loopIndex 10, r is 0 and bars 0 to 9 are used. lowValues
                    ' refers to the same list.
                    Dim highValues As List(Of garleDor.Data.HistoricalDataPoint) = Data.Data.Skip(CType(r, Integer)).Take(e.Period).ToList
                    Dim lowValues = highValues

                    maxLine = highValues.Max(Function(a) a.High)

                    minLine = lowValues.Min(Function(a) a.Low)
                    value1(loopIndex) = Convert.ToDouble(x.GetPricePointValue(e.Price_Type))
                    ' Price is scaled into the window range, centred on zero and smoothed with the
                    ' previous value. Example: min 100, max 110, price 108 and previous 0 give
                    ' 0.66 * 0.3 = 0.198. Equal max and min count as a price centred in the range.
                    If maxLine = minLine Then
                        value2(loopIndex) = 0.67 * value2(loopIndex - 1)
                    Else
                        value2(loopIndex) = 0.66 * (((value1(loopIndex) - minLine) / (maxLine - minLine)) - 0.5) + 0.67 * value2(loopIndex - 1)
                    End If
                    ' Values larger than 0.99 in size are set to 0.999 with their sign, keeping
                    ' both 1 + v and 1 - v positive for the log below.
                    If value2(loopIndex) > 0.99 Then value2(loopIndex) = 0.999
                    If value2(loopIndex) < -0.99 Then value2(loopIndex) = -0.999
                    ' Half the log ratio plus half the previous Fisher value; e.g. value 0.198 and
                    ' previous 0 give 0.5 * ln(1.198 / 0.802), about 0.2007.
                    fish(loopIndex) = 0.5 * Math.Log((1 + value2(loopIndex)) / (1 - value2(loopIndex))) + 0.5 * fish(loopIndex - 1)
                    ' A bar whose Fisher value is infinite emits nothing in any chain, so the
                    ' chains can be shorter than the bars from Period on.
                    If Double.IsInfinity(fish(loopIndex)) = False Then

                        Select Case e.FisherIndicator
                            Case garleDor.FisherSharedInput.EnumFisherIndicator.Fisher_Indicator
                                Result.Data(0).Data.Add(New garleDor.Addin.TechnicalOutputItem(fish(loopIndex), x.Date))
                            Case garleDor.FisherSharedInput.EnumFisherIndicator.Trigger_Indicator
                                ' Trigger is the previous bar's Fisher value, dated at the current
                                ' bar.
                                Result.Data(0).Data.Add(New garleDor.Addin.TechnicalOutputItem(fish(loopIndex - 1), x.Date))
                            Case garleDor.FisherSharedInput.EnumFisherIndicator.Value_Indicator
                                Result.Data(0).Data.Add(New garleDor.Addin.TechnicalOutputItem(value2(loopIndex), x.Date))
                            Case garleDor.FisherSharedInput.EnumFisherIndicator.All
                                Result.Data(0).Data.Add(New garleDor.Addin.TechnicalOutputItem(fish(loopIndex), x.Date))
                                Result.Data(1).Data.Add(New garleDor.Addin.TechnicalOutputItem(fish(loopIndex - 1), x.Date))
                                Result.Data(2).Data.Add(New garleDor.Addin.TechnicalOutputItem(value2(loopIndex), x.Date))
                        End Select
                    End If
                Next
                ' Only the first chain gets the input's pen.
                Result.Data(0).Pen = e.Period_Color

            End If

        Else
            Result.Errors.Add("Data not ready!")
        End If
        Return Result
    End Function

End Class
End Namespace
