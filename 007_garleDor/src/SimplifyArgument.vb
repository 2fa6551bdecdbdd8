''' <summary>
''' Bundles a point list and a tolerance into one simplification argument.
''' </summary>
Public NotInheritable Class SimplifyArgument
    Public Points As List(Of garleDorPoint)
    Public Tolerance As Double
    Public Sub New()

    End Sub
    ''' <summary>
    ''' The list is kept by reference, not copied.
    ''' </summary>
    Public Sub New(ByVal l As List(Of garleDorPoint), tolerance As Decimal)
        Me.Points = l
        Me.Tolerance = tolerance
    End Sub
End Class
