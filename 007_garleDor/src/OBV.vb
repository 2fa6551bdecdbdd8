' Computes a TA library indicator from close prices and volumes. GetData loads the chain for the
' input and hands it to GetDataDirect, which callers can also use with a chain they already hold.
' The parameter array comes from DataHelper. On success one titled chain is filled; otherwise the
' return code or a not-ready error is reported.
Imports garleDor.Addin
Imports garleDor.Data
Imports TicTacTec.TA.Library
Imports System.ComponentModel.DataAnnotations

Public Class GenericIndicatorInputObv
    Inherits GenericTechincalInput
End Class

Public Class GenericIndicatorLoaderObv
    Inherits GenericTechnicalLoader

    Public Sub New()
        AddinBaseName = "Obv"
    End Sub

    Friend Overrides Function GetParameterArray(e As GenericTechincalInput) As Object
        Return garleDor.DataHelper.GetTechnicalInputsAndOuputParameterArray(e)
    End Function

    Public Function GetData(e As GenericIndicatorInputObv) As garleDor.Addin.TechnicalOutput
        Return GetDataDirect(e, e.garleDor.Data.OHLC(e))
    End Function


    Public Function GetDataDirect(e As GenericIndicatorInputObv, h As HistoricalDataPointChain) As garleDor.Addin.TechnicalOutput
        Dim Result As New garleDor.Addin.TechnicalOutput
        If h.IsDataReady Then
            e.In_CloseValues = h.CloseValues
            e.In_VolumeValues = h.VolumeValues
            ' The buffer holds one slot per close value, and In_EndIndex is the last bar.
            e.Out_ReturnValues = New Double(e.In_CloseValues.Count - 1) {}
            e.In_EndIndex = h.Data.Count - 1
            Dim RetCode As TicTacTec.TA.Library.Core.RetCode = Me.GetIndicatorData(e)

            Select Case RetCode
                Case TicTacTec.TA.Library.Core.RetCode.Success
                    Result.Data.Add(New garleDor.Addin.TechnicalDataChain(AddinInfo.Title))
                    ' The count passed is the full buffer length, one slot per close value, read
                    ' from Out_BeginIndex.
                    Result.Data(0).LoadData(h, e.Out_BeginIndex, e.Out_ReturnValues.Length, e.Out_ReturnValues)
                Case Else
                    Result.Errors.Add(RetCode.ToString)
            End Select
        Else
            Result.Errors.Add("Data not ready!")
        End If
        Return Result
    End Function

End Class
