Imports garleDor.Addin
Imports System.Windows.Controls
Imports System.Windows.Media


Partial Public NotInheritable Class GSChartPriceLevelIndicator
    Inherits UserControl

    Sub New(p As Pen)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Arrow.StrokeThickness = p.Thickness
        Arrow.Stroke = p.Brush
    End Sub
    Private CE_Updated As Boolean

    Friend Sub UpdateControls(ByVal e As garleDor.Addin.SignalOutputItem.EnumSignalType, ByVal p As Pen)

        ' Only the first call restyles the arrow. Later calls return at once, so any pen passed
        ' after that is ignored.
        If CE_Updated Then Return
        Arrow.StrokeThickness = p.Thickness
        Arrow.Stroke = p.Brush
        Arrow.Fill.Freeze()
        CE_Updated = True

    End Sub

End Class
