''' <summary>
''' Holds the X and Y bounds with a point list created empty when constructed.
''' </summary>
Public NotInheritable Class NormalizationResult
    Property MaxY As Double
    Property MinY As Double
    Property MaxX As Double
    Property MinX As Double
    Property Points As New List(Of garleDorPoint)
End Class
