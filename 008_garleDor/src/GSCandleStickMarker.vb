' Draws one candlestick per data point for a DynamicDataDisplay chart. Each candle has a thin line
' from Low to High and a wider bar from Open to the marker's own screen point. The bar's colour
' depends on whether Open is at or above the data y of that point. Both pens share one brush and
' are frozen before drawing.
Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Research.DynamicDataDisplay.Common
Imports Microsoft.Research.DynamicDataDisplay.ViewportRestrictions
Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.PointMarkers
Imports Microsoft.Research.DynamicDataDisplay.Common.Auxiliary

''' <summary>
''' Summary description for GsCandleStickMarker
''' </summary>
Public NotInheritable Class GSCandleStickMarker
    Inherits CandleStickPointMarker

    Public Sub New()

    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)


    End Sub


    ''' <summary>
    ''' Maps a data value to screen y through the marker's Transform and keeps the given x; the 0
    ''' used for x during the mapping is thrown away.
    ''' </summary>
    Private Function ValuePoint(ByVal [value] As Double, ByVal x As Double) As Point
        Return New Point(x, (New Point(0, [value]).DataToScreen(Transform)).Y)
    End Function

    Public Overrides Sub Render(ByVal dc As DrawingContext, ByVal screenPoint As Point)
        Dim openPoint = ValuePoint([Open], screenPoint.X)
        Dim yLow = screenPoint.Y
        Dim yOpen = openPoint.Y


        ' Screen y grows downward, so y1 is the lower edge and y2 lies the gap above it, whichever
        ' of the two values is larger; for example yLow 120 and yOpen 80 give y1 120 and y2 80.
        Dim y1 = Math.Max(yLow, yOpen)
        Dim y2 = y1 - Math.Abs(yOpen - yLow)

        Dim brush As Brush
        ' The screen point is mapped back to data space and compared with Open; for example Open
        ' 10 against 9.5 gives black, and equal values are also black.
        If [Open] >= screenPoint.ScreenToData(Transform).Y Then
            ' Black candlestick
            brush = BlackCandleStroke
        Else
            ' White candlestick
            brush = WhiteCandleStroke
        End If

        ' Both pens use the same brush and differ only in width: CandelstickStrokeWidth for the
        ' Low–High line and CandelstickWidth for the body.
        Dim linePen = New Pen(brush, CandelstickStrokeWidth)
        Dim candlestickPen = New Pen(brush, CandelstickWidth)

        ' Freezing to improve performance
        If linePen.CanFreeze Then
            linePen.Freeze()
        End If

        If linePen.Brush.CanFreeze Then
            linePen.Brush.Freeze()
        End If

        If candlestickPen.CanFreeze Then
            candlestickPen.Freeze()
        End If

        If candlestickPen.Brush.CanFreeze Then
            candlestickPen.Brush.Freeze()
        End If

        ' Drawing order and parameters are important
        dc.DrawLine(linePen, ValuePoint(Low, screenPoint.X), ValuePoint(High, screenPoint.X))
        dc.DrawLine(candlestickPen, New Point(screenPoint.X, y1), New Point(screenPoint.X, y2))
    End Sub
End Class
