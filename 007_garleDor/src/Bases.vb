' Provides serializable bases: one post-processes a signal's buy/sell data under the given
' options, and the other gets its image display details from DataHelper.
Imports System.Windows.Forms
Imports System.Linq
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Interfaces


<Serializable> Public MustInherit Class LocalSignalBase : Inherits SignalBase
    ''' <summary>
    ''' The color is copied even when Data is empty; otherwise normalizing comes before filtering by
    ''' e.Include, and inversion applies last to whatever the filter keeps.
    ''' </summary>
    Protected Sub Process(t As SignalOutput, e As ISignalOptions)
        t.Flag_Color = e.Flag_Color
        If t.Data.Any Then
            'Re-arrange buy/sell sequence
            If e.Normalize_Signal Then DataHelper.NormalizeBuySellData(t.Data)
            'Filter signals per defined application criteria
            DataHelper.FilterBuySellData(t.Data, e.Include)
            If e.Invert_Signals Then DataHelper.InvertSignals(t.Data)
        End If
    End Sub
End Class

<Serializable> Public Class LocalGenericPatternInput
    Inherits GenericPatternInput
    Public Overrides Function GetImageDisplayDetailsPerForm(ByVal a As garleDor.Addin.AddinClassInfo) As ImageDisplayDetails
        Return DataHelper.GetImageDisplayDetailsPerForm(a, Me)
    End Function
End Class
