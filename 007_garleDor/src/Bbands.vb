' Computes upper, middle and lower bands from a chosen price series and plots each band with its
' own pen. Price_Type selects the series. Dev_Up and Dev_Down scale the bands, and MA_Type picks
' the moving average behind them. The single Period_Color is hidden from chart and condition
' configuration. GetData fetches the chain, fills the three output buffers through
' GetIndicatorData, copies the begin index and count back from the result array, and loads three
' chains in upper, middle, lower order.
Imports System.ComponentModel
Imports garleDor.Data.HistoricalDataPointChain

<Serializable()>
Public NotInheritable Class GenericIndicatorInputBbands
    Inherits GenericTechincalInput

    ''' <summary>
    ''' Whatever series is chosen here is stored in In_CloseValues, because that is the only price
    ''' array the loader passes.
    ''' </summary>
    Public Property Price_Type As EmumValueType = EmumValueType.Closing_Price
    <Description("Upper deviation value.")>
    Public Property Dev_Up As Double = 0
    <Description("Lower deviation value.")>
    Public Property Dev_Down As Double = 0
    <Description("Specifies underlying moving average to model.")>
    Public Property MA_Type As TicTacTec.TA.Library.Core.MAType = TicTacTec.TA.Library.Core.MAType.Ema


    Public Out_UpperBand As Double()
    Public Property Upper_Band_Color As Windows.Media.Pen = MyBase.GetDefaultPen

    Public Out_MiddleBand As Double()
    Public Property Middle_Band_Color As Windows.Media.Pen = MyBase.GetDefaultPen

    Public Out_LowerBand As Double()
    Public Property Lower_Band_Color As Windows.Media.Pen = MyBase.GetDefaultPen


    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The chosen price type is appended with underscores turned into spaces, so
            ' Closing_Price reads "Closing Price".
            Return MyBase.SubTitle & " " & Price_Type.ToString.Replace("_", " ")
        End Get
    End Property


    <Attributes.HidesAtChartConfiguration>
    <Bindable(False)>
    <Attributes.HidesAtConditionConfiguration>
    Public Overrides Property Period_Color As Windows.Media.Pen

    Public Overrides Function IsValid() As Boolean
        Errors.Clear()

        Return Not Errors.HasErrors
    End Function


End Class
<Serializable()>
Public NotInheritable Class GenericIndicatorLoaderBbands
    Inherits GenericTechnicalLoader

    Sub New()
        MyBase.New
        AddinBaseName = "Bbands"
    End Sub


    Friend Overrides Function GetParameterArray(e As GenericTechincalInput) As Object
        Return New Object() {e.In_StartIndex, e.In_EndIndex, e.In_CloseValues, e.Period, DirectCast(e, GenericIndicatorInputBbands).Dev_Up, DirectCast(e, GenericIndicatorInputBbands).Dev_Down, DirectCast(e, GenericIndicatorInputBbands).MA_Type, e.Out_BeginIndex, e.Out_ValuesLength, DirectCast(e, GenericIndicatorInputBbands).Out_UpperBand, DirectCast(e, GenericIndicatorInputBbands).Out_MiddleBand, DirectCast(e, GenericIndicatorInputBbands).Out_LowerBand}
    End Function


    Public Function GetData(e As GenericIndicatorInputBbands) As Addin.TechnicalOutput
        Dim h = e.garleDor.Data.OHLC(e)
        Dim t As New Addin.TechnicalOutput


        If h.IsDataReady Then
            ' The count is cleared before the call so a value from an earlier run does not carry
            ' over if the call fills nothing.
            e.Out_ValuesLength = 0


            e.In_CloseValues = h.GetPriceValues(e.Price_Type)


            ' All three bands get one slot per price value, because TA-Lib writes them in
            ' parallel.
            ReDim e.Out_UpperBand(e.In_CloseValues.Count - 1),
                  e.Out_MiddleBand(e.In_CloseValues.Count - 1),
                  e.Out_LowerBand(e.In_CloseValues.Count - 1)

            e.In_EndIndex = h.Data.Count - 1

            ' The begin index and count are read back from positions 7 and 8 of the result array.
            ' This happens whether or not the call succeeded.
            Dim rc = GetIndicatorData(e)


            ' The count and the first index TA-Lib reported.
            e.Out_ValuesLength = CInt(e.OutputData(8))

            ' The first bar with a full window, e.g. 19 for a simple average of 20.
            e.Out_BeginIndex = CInt(e.OutputData(7))

            If rc = 0 Then
                t.Data.Add(New Addin.TechnicalDataChain(AddinInfo.Title))
                'Upper Band
                DataHelper.LoadTechnicalData(t.Data(0), h, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_UpperBand, e.Offset, e.Interval)
                t.Data(0).Pen = e.Upper_Band_Color

                t.Data.Add(New Addin.TechnicalDataChain(AddinInfo.Title))
                'Middle Band
                DataHelper.LoadTechnicalData(t.Data(1), h, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_MiddleBand, e.Offset, e.Interval)
                t.Data(1).Pen = e.Middle_Band_Color

                t.Data.Add(New Addin.TechnicalDataChain(AddinInfo.Title))
                'Lower Band
                DataHelper.LoadTechnicalData(t.Data(2), h, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_LowerBand, e.Offset, e.Interval)
                t.Data(2).Pen = e.Lower_Band_Color
            Else
                t.Errors.Add(rc.ToString)
            End If
        Else
            t.Errors.Add("Data not ready!")
        End If

        Return t
    End Function

End Class
