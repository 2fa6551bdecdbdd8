' Stand-in for DynamicDataDisplay's CoordinateTransform (not served): maps the visible data
' rectangle onto a graph's screen area, y growing upwards in data and downwards on screen.
Public Class CoordinateTransform
    Public ReadOnly Property Visible As DataRect
    Public ReadOnly Property ScreenRect As Rect

    Public Sub New(visible As DataRect, screenRect As Rect)
        Me.Visible = visible
        Me.ScreenRect = screenRect
    End Sub

    Public Function DataToScreen(p As Point) As Point
        Return New Point(ScreenRect.Left + (p.X - Visible.XMin) / Visible.Width * ScreenRect.Width,
                         ScreenRect.Bottom - (p.Y - Visible.YMin) / Visible.Height * ScreenRect.Height)
    End Function

    Public Function ScreenToData(p As Point) As Point
        Return New Point(Visible.XMin + (p.X - ScreenRect.Left) / ScreenRect.Width * Visible.Width,
                         Visible.YMin + (ScreenRect.Bottom - p.Y) / ScreenRect.Height * Visible.Height)
    End Function
End Class
