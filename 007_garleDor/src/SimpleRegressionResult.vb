''' <summary>
''' Holds a fitted line's intercept and slope; a zero slope counts as neither up nor down.
''' </summary>
Public NotInheritable Class SimpleRegressionResult

    Property Slope As Double
    Property b As Double

    Public Function SlopeIsDown() As Boolean
        Return Me.Slope < 0
    End Function

    Public Function SlopeIsUp() As Boolean
        Return Me.Slope > 0
    End Function

    ''' <summary>
    ''' Item1 becomes the intercept b and Item2 the slope.
    ''' </summary>
    Public Sub New(t As Tuple(Of Double, Double))
        b = t.Item1
        Slope = t.Item2
    End Sub

End Class
