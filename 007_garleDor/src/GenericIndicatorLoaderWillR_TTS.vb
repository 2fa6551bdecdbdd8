' Exposes the inherited WillR loader as a signal source. GetData loads OHLC data, runs
' GetDataDirect, and converts the first result series to signals when no errors were reported;
' otherwise it returns the errors. The color mapping applies in both cases. ValidateAndModifyAddin
' adds a "_TTS" suffix to the identifier and limits use to single-series line charts.
Option Strict On
Option Explicit On

Imports garleDor.Addin
Imports garleDor.Data.HistoricalDataPoint
Imports garleDor.Interfaces

#Region " TTS Williams %R "

<System.Serializable()> _
Public NotInheritable Class GenericIndicatorLoaderWillR_TTS
    Inherits GenericIndicatorLoaderWillR


#Region " Methods "

    Public Function GetData(ByVal e As GenericIndicatorInputWillR_TTS) As SignalOutput

        ' get the data
        Dim lo As New SignalOutput()

        Dim dataChain As Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Dim outData As TechnicalOutput = MyBase.GetDataDirect(e, dataChain)

        If Not outData.Errors.HasErrors Then
            ' transform to signals
            lo = outData.Data(0).Data.ToSignals(dataChain, e, e)
        Else
            lo.Errors.Add(outData.Errors)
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

    ''' <summary>
    ''' Unlike the sibling loaders, this overrides rather than shadows, so calls made through a base
    ''' reference also reach it.
    ''' </summary>
    Public Overrides Function GetDynamicAddinList() As List(Of AddinClassInfo)

        Return GetDynamicAddinListShared(MyBase.AddinInfo, Me.AddinBaseName, AddinClassInfo.EnumAddinType.Loader, Me)
    End Function

#End Region

End Class

#End Region '' TTS Williams %R
