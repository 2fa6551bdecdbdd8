' Bid-size counterpart of the ask-size ratio signal. It delegates the same way to the shared ratio
' logic and differs only in its metadata and in setting the bid-size focus.
Imports garleDor.Addin

<Serializable()>
Public NotInheritable Class BidSizeRatio
    Inherits QuoteSignalBase

    Public Sub New()
    End Sub

    Private _AddinClassInfo As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            ' Metadata is built once on first read, and the same cached instance is returned
            ' afterwards.
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New AddinClassInfo()
                With _AddinClassInfo
                    .Title = "[i] Bid Size Ratio"
                    .Description = "Signals buy or sell based on Bid Size Ratio criteria."
                    .UniqueGUID = "8EE652A4-D4B1-4905-BCFA-83BE56BD2638"
                    .AddinType = AddinClassInfo.EnumAddinType.TechnicalSignal
                    .Released = #06/05/2013#
                    .QuickInfoURL = "http://www.garledor.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/_Quote_Signals/20_Bid_Size_Ratio.htm"
                End With
            End If
            Return _AddinClassInfo
        End Get
    End Property

    Public Function [GetData](e As SharedRatioInput) As QuoteSignalOutput
        ' Focus is set on the passed input itself, so the caller's object keeps the bid-size focus
        ' after the call returns.
        e.Focus = SharedRatioInput.EnumFocus.bidSize
        Return SharedRatioAddin.GetData(e)
    End Function

End Class
