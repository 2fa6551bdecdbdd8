' Turns the base loader's technical output into buy/sell signals for charting. GetData pulls OHLC
' data for the input, feeds it to the inherited GetDataDirect, and converts the first output
' series into signals unless errors came back. ValidateAndModifyAddin tags the add-in identifier
' and admits only single-series line charts.
Option Strict On
Option Explicit On

Imports garleDor.Addin
Imports garleDor.Data.HistoricalDataPoint
Imports garleDor.Interfaces

#Region " TTS Als "

<System.Serializable()> _
Public NotInheritable Class GenericIndicatorLoaderAd_TTS
    Inherits GenericIndicatorLoaderAd


#Region " Methods "

    Public Function GetData(ByVal e As GenericIndicatorInputAd_TTS) As SignalOutput

        ' get the data
        Dim lo As New SignalOutput()

        Dim dataChain As Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Dim outData As TechnicalOutput = MyBase.GetDataDirect(e, dataChain)

        If outData.Errors.HasErrors Then
            lo.Errors.Add(outData.Errors)
        Else
            ' transform to signals
            lo = outData.Data(0).Data.ToSignals(dataChain, e, e)
        End If

        ' Runs on both branches, so an error result still carries a mapped color.
        lo.Flag_Color = e.PeriodBrushToColor(lo.Flag_Color)

        Return lo
    End Function

#End Region

#Region " IValidateAndModifyAddin Members "

    Public Overrides Function ValidateAndModifyAddin(ByVal e As AddinClassInfo) As Boolean

        ' The suffix is appended on every call, so validating the same info twice yields
        ' "_TTS_TTS".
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

#End Region '' TTS AD
