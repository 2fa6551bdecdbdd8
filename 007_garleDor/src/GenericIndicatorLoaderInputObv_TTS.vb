' Wraps the inherited Obv loader so that its output arrives as signals. GetData loads OHLC data
' for the input and runs GetDataDirect over it. On success it converts the first output series
' with ToSignals, passing the input twice. On failure it copies the errors into a fresh
' SignalOutput. Either way, the flag color is remapped through the input before returning.
Option Strict On
Option Explicit On

Imports System

Imports garleDor.Addin
Imports garleDor.Tools
Imports garleDor.Tools.ExtensionMethods
Imports garleDor.Data.HistoricalDataPoint
Imports garleDor.Data
Imports garleDor.Data.PriceInformation

<System.Serializable()> _
Public NotInheritable Class GenericIndicatorLoaderInputObv_TTS
    Inherits GenericIndicatorLoaderObv


#Region " Methods "

    Public Function GetData(ByVal e As GenericIndicatorInputObv_TTS) As SignalOutput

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
    ''' Shadows hides rather than overrides the base member, so a call made through a base-class
    ''' reference runs the base version, not this one.
    ''' </summary>
    Public Shadows Function GetDynamicAddinList() As List(Of AddinClassInfo)

        Return GetDynamicAddinListShared(MyBase.AddinInfo, Me.AddinBaseName, AddinClassInfo.EnumAddinType.Loader, Me)
    End Function

#End Region

End Class
