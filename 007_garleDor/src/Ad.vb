''' <summary>
''' Runs a TA-Lib indicator over the high, low, close and volume series of a historical chain and
''' returns it as one plotted line. The input takes no period: Period is hidden from binding, the
''' parameter array leaves it out, and IsValid has nothing to check. GetData fetches the chain for
''' the input and passes it to GetDataDirect. GetDataDirect fills the input arrays, calls
''' GetIndicatorData, and then either copies the result into a TechnicalOutput or records the return
''' code or a not-ready message as an error.
''' </summary>
<Serializable()>
Public Class GenericIndicatorInputAd
    Inherits GenericTechincalInput

    Public Overrides Function IsValid() As Boolean
        Errors.Clear()


        Return Not Errors.HasErrors
    End Function

    <ComponentModel.Bindable(False)>
    Public Overrides Property Period As Integer

End Class
<Serializable()>
Public Class GenericIndicatorLoaderAd
    Inherits GenericTechnicalLoader

    Sub New()
        MyBase.New
        AddinBaseName = "Ad"
    End Sub


    Friend Overrides Function GetParameterArray(e As GenericTechincalInput) As Object
        Return New Object() {e.In_StartIndex, e.In_EndIndex, e.In_HighValues, e.In_LowValues, e.In_CloseValues, e.In_VolumeValues, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_ReturnValues}
    End Function


    Public Function GetData(e As GenericIndicatorInputAd) As Addin.TechnicalOutput

        Return GetDataDirect(e, e.garleDor.Data.OHLC(e))

    End Function

    Public Function GetDataDirect(e As GenericIndicatorInputAd, h As Data.HistoricalDataPointChain) As Addin.TechnicalOutput
        Dim t As New Addin.TechnicalOutput
        If h.IsDataReady Then

            e.In_LowValues = h.LowValues
            e.In_VolumeValues = h.VolumeValues
            e.In_HighValues = h.HighValues
            e.In_CloseValues = h.CloseValues


            ' The output buffer has one slot per close value, so the indicator can write a value
            ' for every bar it fills.
            ReDim e.Out_ReturnValues(e.In_CloseValues.Count - 1)

            e.In_EndIndex = h.Data.Count - 1


            ' The count is set to the full chain before the call and is passed to
            ' LoadTechnicalData unchanged. For example, with 100 bars EndIndex is 99 and the count
            ' is 100.
            e.Out_ValuesLength = e.In_EndIndex + 1


            Dim rc = GetIndicatorData(e)


            If rc = TicTacTec.TA.Library.Core.RetCode.Success Then
                t.Data.Add(New Addin.TechnicalDataChain(AddinInfo.Title))
                DataHelper.LoadTechnicalData(t.Data(0), h, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_ReturnValues, e.Offset, e.Interval)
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
