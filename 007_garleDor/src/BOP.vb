' Computes a TA library indicator over open, high, low and close prices. GetData fills the input's
' arrays from the OHLC chain and calls the inherited GetIndicatorData. On success it loads the
' returned values into one titled chain; otherwise it reports the return code or a not-ready
' error.
Imports TicTacTec.TA.Library
Imports garleDor.Addin

<Serializable()>
Public NotInheritable Class GenericIndicatorInputBop
    Inherits GenericTechincalInput
End Class

<Serializable()>
Public NotInheritable Class GenericIndicatorLoaderBop
    Inherits GenericTechnicalLoader

    Public Sub New()
        AddinBaseName = "Bop"
    End Sub

    ''' <summary>
    ''' The order matters: GetData reads OutputData(6) and OutputData(7), which line up with
    ''' Out_BeginIndex and Out_ValuesLength in this array.
    ''' </summary>
    Friend Overrides Function GetParameterArray(e As GenericTechincalInput) As Object
        Return New Object() {e.In_StartIndex, e.In_EndIndex, e.In_OpenValues, e.In_HighValues, e.In_LowValues,
                             e.In_CloseValues, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_ReturnValues}
    End Function

    Public Function GetData(e As GenericIndicatorInputBop) As garleDor.Addin.TechnicalOutput
        Dim Data As garleDor.Data.HistoricalDataPointChain
        Data = e.garleDor.Data.OHLC(e)
        Dim Result As New garleDor.Addin.TechnicalOutput
        If Data.IsDataReady Then
            e.In_HighValues = Data.HighValues
            e.In_LowValues = Data.LowValues
            e.In_OpenValues = Data.OpenValues
            e.In_CloseValues = Data.CloseValues
            ' The output buffer has one slot per close value, and In_EndIndex marks the last bar.
            e.Out_ReturnValues = New Double(e.In_CloseValues.Count - 1) {}
            e.In_EndIndex = Data.Data.Count - 1
            Dim RetCode As TicTacTec.TA.Library.Core.RetCode
            RetCode = Me.GetIndicatorData(e)
            Select Case RetCode
                Case TicTacTec.TA.Library.Core.RetCode.Success
                    Result.Data.Add(New garleDor.Addin.TechnicalDataChain(AddinInfo.Title))
                    Result.Data(0).LoadData(Data, e.OutputData(6), e.OutputData(7), e.Out_ReturnValues)
                Case Else
                    Result.Errors.Add(RetCode.ToString)
            End Select
        Else
            Result.Errors.Add("Data not ready!")
        End If
        Return Result
    End Function

End Class
