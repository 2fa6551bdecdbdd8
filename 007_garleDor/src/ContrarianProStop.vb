' Raises a contrarian quote signal when the newest candle's chosen trigger price sits above or
' below a level set a given fraction of the candle's FullSize above its low. GetData first
' validates the input, then loads OHLC history for the symbol, interval and time span, and
' considers only the last candle. The candle must pass both the maximum and minimum size filters
' before any level is tested. Add-in metadata is built once and cached in a field.
Imports garleDor.CommonClassCollections
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Helpers

Imports garleDor.Abstracts.CommonShared

Public NotInheritable Class ContrarianProStop
    Inherits QuoteSignalBase

#Region "Info"
    ''' <summary>
    ''' Cache for the add-in metadata, filled on first read of AddinInfo and returned on every later
    ''' read.
    ''' </summary>
    Dim _Info As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            If _Info Is Nothing Then
                _Info = New AddinClassInfo
                With _Info
                    .Title = "[i] Contrarian Pro"
                    .Description = "Designed to trade in a contrarian manner by limiting trades to only contrarian areas of a candle."
                    .UniqueGUID = "B16B410E-E97C-46C9-8882-8A7F98975F1D"
                    .AddinType = AddinClassInfo.EnumAddinType.Quote_Signal
                    .Released = #1/14/2014#
                    .QuickInfoURL = "http://www.tradedesk-help.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/_Quote_Signals/20_Contrarian_Pro.htm"
                End With
            End If
            Return _Info
        End Get
    End Property
#End Region

    Public Function GetData(e As ContrarianProInput) As QuoteSignalOutput

        Dim myContrarianProOuput As New QuoteSignalOutput
        '------------------------------------------------------------------------------------------ 
        If Not e.IsValid Then
            ' Input errors replace anything already on the output; when validation fails without
            ' giving a reason, a generic message is added so a failed call never comes back with
            ' an empty error list.
            myContrarianProOuput.Errors.Clear()
            myContrarianProOuput.Errors.Add(e.Errors)
            If Not myContrarianProOuput.Errors.HasErrors Then myContrarianProOuput.Errors.Add("Check input")
            Return myContrarianProOuput
        End If
        '------------------------------------------------------------------------------------------ 
        Dim HistoricalData = e.garleDor.Data.OHLC(e.Symbol, e.Interval, e.Time_Span)
        ' At least one bar is needed because only the last bar is examined.
        If HistoricalData.IsDataReady AndAlso HistoricalData.Data.Count > 0 Then
            Dim LastDataPoint = HistoricalData.Data.Last

            ' If either size filter fails, the output is returned with no signal, no value and no
            ' error.
            If DataHelper.MeetsMaximumCandleSize(LastDataPoint, Convert.ToDouble(e.Maximum_Candle_Size)) AndAlso _
                DataHelper.MeetsMinimumCandleSize(LastDataPoint, Convert.ToDouble(e.Minimum_Candle_Size)) Then

                ' Distance of the level above the low; Abs keeps it non-negative even when
                ' Percentage is negative.
                Dim DiffFromLow As Decimal = Math.Abs(LastDataPoint.FullSize * e.Percentage)
                Dim LastValue As Decimal = LastDataPoint.GetPricePointValue(e.Trigger_Price)

                Select Case e.Trigger_Location
                    Case DataHelper.EnumLevelAboveBelowType.Above
                        ' Example: Low 10, FullSize 2, Percentage 0.25 gives a level of 10.5, so a
                        ' trigger price of 10.8 sets the signal and 10.3 does not.
                        If Convert.ToDouble(LastValue) > Convert.ToDouble(DiffFromLow) + LastDataPoint.Low Then
                            myContrarianProOuput.Data.SignalType = e.Trigger_Target
                        End If
                    Case DataHelper.EnumLevelAboveBelowType.Below
                        ' Same level as the Above case, with the comparison reversed.
                        If Convert.ToDouble(LastValue) < LastDataPoint.Low + Convert.ToDouble(DiffFromLow) Then
                            myContrarianProOuput.Data.SignalType = e.Trigger_Target
                        End If
                End Select

                ' The trigger price is reported whenever the size filters pass, whether or not the
                ' signal fired.
                myContrarianProOuput.Data.Value = LastValue
            End If

        Else
            myContrarianProOuput.Errors.Add("Data not ready!")
        End If
        Return myContrarianProOuput
    End Function
End Class
