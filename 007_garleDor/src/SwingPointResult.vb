''' <summary>
''' Holds a swing point with its High and Low prices, a pivot flag, and initial, middle and final
''' indexes.
''' </summary>
Public NotInheritable Class SwingPointResult
    Public DataPoint As SwingPoint
    Public Property High As Decimal
    Public Property Low As Decimal
    Public IsPivot As Boolean
    Public Property FinalPointIndex As Integer
    Public Property MidPointIndex As Integer
    Public Property InitialIndex As Integer
End Class
