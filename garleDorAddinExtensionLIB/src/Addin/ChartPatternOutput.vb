Namespace Addin

    ''' <summary>
    ''' The answer of a chart-pattern add-in: the patterns found.
    ''' </summary>
    <Serializable()> Public Class ChartPatternOutput : Inherits OutputTechnicalBase

        Public Property Data As New List(Of ChartPatternOutputItem)

        Public Sub Add(e As ChartPatternOutputItem)
            Data.Add(e)
        End Sub

    End Class

End Namespace
