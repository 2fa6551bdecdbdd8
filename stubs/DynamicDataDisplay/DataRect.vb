' Stand-in for DynamicDataDisplay's DataRect (not served): a rectangle in data coordinates.
Public Structure DataRect
    Public Property XMin As Double
    Public Property YMin As Double
    Public Property Width As Double
    Public Property Height As Double

    Public Sub New(xMin As Double, yMin As Double, width As Double, height As Double)
        Me.XMin = xMin
        Me.YMin = yMin
        Me.Width = width
        Me.Height = height
    End Sub
End Structure
