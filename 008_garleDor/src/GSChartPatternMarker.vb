' Supplies a DynamicDataDisplay point marker that creates a GSChartPatternIndicator with the
' constructor's colour and title. It places the indicator horizontally centred on the data point,
' 80 pixels below it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Research.DynamicDataDisplay.PointMarkers

Public NotInheritable Class GSChartPatternMarker
    Inherits ShapeElementPointMarker

    Public Sub New(e As Color, iTitle As String)
        Color = e
        Title = iTitle
    End Sub

    Dim Color As Color
    Dim Title As String

    ''' <summary>
    ''' Left empty because colour and title are already applied when CreateMarker builds the
    ''' element.
    ''' </summary>
    Public Overrides Sub SetMarkerProperties(marker As UIElement)
    End Sub

    Public Overrides Sub SetPosition(marker As UIElement, screenPoint As Point)
        ' The cast expects an element made by CreateMarker. ActualWidth is zero before layout, so
        ' a first placement may not be centred.
        Canvas.SetLeft(marker, screenPoint.X - CType(marker, GSChartPatternIndicator).ActualWidth / 2)
        Canvas.SetTop(marker, screenPoint.Y + 80)
    End Sub

    Public Overrides Function CreateMarker() As UIElement
        Dim g = New GSChartPatternIndicator(Color, Title)
        Return g
    End Function
End Class
