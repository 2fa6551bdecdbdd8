' Adapts the inherited Wma loader to emit signals instead of raw technical output. GetData fetches
' OHLC data and computes through GetDataDirect. It then either converts the first result series to
' signals or carries the errors in an otherwise empty SignalOutput, and finally remaps the flag
' color through the input. ValidateAndModifyAddin appends "_TTS" to the identifier and accepts
' only non-multi-series line charts.
Option Strict On
Option Explicit On

Imports garleDor.Addin
Imports garleDor.Data.HistoricalDataPoint
Imports garleDor.Interfaces

#Region " TTS WMA "

<System.Serializable()> _
Public NotInheritable Class GenericIndicatorLoaderWMA_TTS
    Inherits GenericIndicatorLoaderWma


#Region " Methods "

    Public Function GetData(ByVal e As GenericIndicatorInputWMA_TTS) As SignalOutput

        ' get the data
        Dim lo As New SignalOutput()

        Dim dataChain As Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Dim outData As TechnicalOutput = MyBase.GetDataDirect(e, dataChain)

        ' Data(0) is read only when no errors were reported.
        If outData.Errors.HasErrors Then
            lo.Errors.Add(outData.Errors)
        Else
            ' transform to signals
            lo = outData.Data(0).Data.ToSignals(dataChain, e, e)
        End If

        lo.Flag_Color = e.PeriodBrushToColor(lo.Flag_Color)

        Return lo
    End Function

#End Region

#Region " IValidateAndModifyAddin Members "

    Public Overrides Function ValidateAndModifyAddin(ByVal e As AddinClassInfo) As Boolean

        e.UniqueGUID = e.UniqueGUID & "_TTS"

        Return Not e.ChartsMultipleSeries AndAlso e.ChartType = AddinClassInfo.EnumChartType.Line
    End Function

#End Region

#Region " Methods "

    Public Shadows Function GetDynamicAddinList() As List(Of AddinClassInfo)

        Return GetDynamicAddinListShared(MyBase.AddinInfo, Me.AddinBaseName, AddinClassInfo.EnumAddinType.Loader, Me)
    End Function

#End Region

End Class

#End Region '' TTS WMA
