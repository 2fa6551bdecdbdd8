''' <summary>
''' Computes a TA-Lib oscillator from high, low, close and volume, using a fast and a slow period in
''' place of the single Period, which is hidden from binding. IsValid checks both periods, then
''' checks their order. The loader builds the positional argument array, runs GetIndicatorData and
''' loads the output into one line. The begin index and count come back from the result array.
''' GetData fetches the chain itself, while GetDataDirect accepts one from the caller.
''' </summary>
<Serializable()>
Public NotInheritable Class GenericIndicatorInputAdOsc
    Inherits GenericTechincalInput

    <ComponentModel.Bindable(False)>
    Public Overrides Property Period As Integer

    Public Property Slow_Period As Integer = 15
    Public Property Fast_Period As Integer = 5

    Public Overrides Function IsValid() As Boolean
        Errors.Clear()

        ' Both this check and the greater-than-zero check below test value > 0. A period of 0 or
        ' less therefore adds two messages for the same field.
        TechnicalInputBase.AddMustBePositiveError(Errors, "Slow Period", Slow_Period)
        TechnicalInputBase.AddMustBePositiveError(Errors, "Fast Period", Fast_Period)

        TechnicalInputBase.AddMustBeGreaterThanZeroError(Errors, "Slow Period", Slow_Period)
        TechnicalInputBase.AddMustBeGreaterThanZeroError(Errors, "Fast Period", Fast_Period)


        ' VB evaluates this left to right as (Slow_Period >= Fast_Period) = False. With Slow 3 and
        ' Fast 5 it adds the message and returns False at once. Equal periods pass. The defaults
        ' of 15 and 5 are valid.
        If Slow_Period >= Fast_Period = False Then
            Errors.Add("Slow period is less than the fast period.")
            Return False
        Else
            Return Not Errors.HasErrors
        End If

    End Function

End Class
<Serializable()>
Public NotInheritable Class GenericIndicatorLoaderAdOsc
    Inherits GenericTechnicalLoader

    Sub New()
        MyBase.New
        AddinBaseName = "AdOsc"
    End Sub


    Friend Overrides Function GetParameterArray(e As GenericTechincalInput) As Object
        ' Fast comes before Slow, and Out_BeginIndex and Out_ValuesLength sit at positions 8 and
        ' 9. The typed overload below builds the same array without casting.
        Return New Object() {e.In_StartIndex, e.In_EndIndex, e.In_HighValues, e.In_LowValues, e.In_CloseValues, e.In_VolumeValues, DirectCast(e, GenericIndicatorInputAdOsc).Fast_Period, DirectCast(e, GenericIndicatorInputAdOsc).Slow_Period, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_ReturnValues}
    End Function
    Friend Overloads Function GetParameterArray(e As GenericIndicatorInputAdOsc) As Object
        Return New Object() {e.In_StartIndex, e.In_EndIndex, e.In_HighValues, e.In_LowValues, e.In_CloseValues, e.In_VolumeValues, e.Fast_Period, e.Slow_Period, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_ReturnValues}
    End Function


    Public Function GetData(e As GenericIndicatorInputAdOsc) As Addin.TechnicalOutput

        Return GetDataDirect(e, e.garleDor.Data.OHLC(e))

    End Function


    Public Function GetDataDirect(e As GenericIndicatorInputAdOsc, h As Data.HistoricalDataPointChain) As Addin.TechnicalOutput
        Dim t As New Addin.TechnicalOutput
        If h.IsDataReady Then

            e.In_LowValues = h.LowValues
            e.In_VolumeValues = h.VolumeValues
            e.In_HighValues = h.HighValues
            e.In_CloseValues = h.CloseValues


            ReDim e.Out_ReturnValues(e.In_CloseValues.Count - 1)

            e.In_EndIndex = h.Data.Count - 1


            Dim rc = GetIndicatorData(e)


            If rc = TicTacTec.TA.Library.Core.RetCode.Success Then
                t.Data.Add(New Addin.TechnicalDataChain(AddinInfo.Title))
                ' Positions 8 and 9 of the array match Out_BeginIndex and Out_ValuesLength in
                ' GetParameterArray, so the begin index and count are read back from the result
                ' array.
                DataHelper.LoadTechnicalData(t.Data(0), h, e.OutputData(8), e.OutputData(9), e.Out_ReturnValues, e.Offset, e.Interval)
                t.Data(0).Pen = e.Period_Color
            Else
                t.Errors.Add(rc.ToString)
            End If
        Else
            t.Errors.Add("Data not ready!")
        End If

        Return t
    End Function

End Class
