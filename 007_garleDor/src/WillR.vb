''' <summary>
''' Runs a TA-Lib indicator over high, low and close with the inherited Period and returns one line.
''' GetData fetches the chain for the input and passes it to GetDataDirect, which sizes the output
''' buffer, runs GetIndicatorData and loads the result.
''' </summary>
<Serializable()>
Public Class GenericIndicatorInputWillR
    Inherits GenericTechincalInput

    Public Sub New()
        MyBase.New
    End Sub


End Class
<Serializable()>
Public Class GenericIndicatorLoaderWillR
    Inherits GenericTechnicalLoader

    Sub New()
        MyBase.New
        AddinBaseName = "WillR"
    End Sub


    Friend Overrides Function GetParameterArray(e As GenericTechincalInput) As Object
        Return New Object() {e.In_StartIndex, e.In_EndIndex, e.In_HighValues, e.In_LowValues, e.In_CloseValues, e.Period, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_ReturnValues}
    End Function


    Public Function GetData(e As GenericIndicatorInputWillR) As Addin.TechnicalOutput

        Return GetDataDirect(e, e.garleDor.Data.OHLC(e))

    End Function

    Public Function GetDataDirect(e As GenericIndicatorInputWillR, h As Data.HistoricalDataPointChain) As Addin.TechnicalOutput
        Dim t As New Addin.TechnicalOutput
        If h.IsDataReady Then


            e.In_CloseValues = h.CloseValues
            e.In_HighValues = h.HighValues
            e.In_LowValues = h.LowValues


            ReDim e.Out_ReturnValues(e.In_CloseValues.Count - 1)

            e.In_EndIndex = h.Data.Count - 1


            Dim rc = GetIndicatorData(e)


            If rc = TicTacTec.TA.Library.Core.RetCode.Success Then
                t.Data.Add(New Addin.TechnicalDataChain(AddinInfo.Title))
                ' The begin index and count are read from positions 6 and 7 of the result array,
                ' which hold Out_BeginIndex and Out_ValuesLength. This path calls LoadData
                ' directly, so it sets no Offset, Interval or pen.
                t.Data(0).LoadData(h, CInt(e.OutputData(6)), CInt(e.OutputData(7)), e.Out_ReturnValues)
            Else
                t.Errors.Add(rc.ToString)
            End If
        Else
            t.Errors.Add("Data not ready!")
        End If

        Return t
    End Function

End Class
