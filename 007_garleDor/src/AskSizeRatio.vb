' Ask-size quote signal that supplies add-in metadata to the host and computes its result by
' setting the shared ratio input's focus to ask size and delegating to the shared ratio logic.
Imports garleDor.Addin

<Serializable()>
Public NotInheritable Class AskSizeRatio
    Inherits QuoteSignalBase

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo() With {
                .Title = "[i] Ask Size Ratio",
                .Description = "Signals buy or sell based on Ask Size Ratio criteria.",
                .UniqueGUID = "BCA5F57B-8DD1-4583-B951-465F54073D95",
                .AddinType = AddinClassInfo.EnumAddinType.TechnicalSignal,
                .Released = #06/05/2013#,
                .QuickInfoURL = "http://www.garledor.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/_Quote_Signals/20_Ask_Size_Ratio.htm"
            }
        End Get
    End Property

    Public Function [GetData](e As SharedRatioInput) As QuoteSignalOutput
        ' This overwrites Focus on the caller's own input object, so any focus it carried before
        ' is replaced.
        e.Focus = SharedRatioInput.EnumFocus.askSize
        Return SharedRatioAddin.GetData(e)
    End Function

End Class
