Namespace Addin

    ''' <summary>
    ''' The answer of a candlestick-pattern add-in: the patterns found.
    ''' </summary>
    <Serializable()> Public Class CandleStickPatternOutput : Inherits OutputTechnicalBase

        Public Property Data As New List(Of CandleStickPatternOutputItem)

        Public Sub Add(e As CandleStickPatternOutputItem)
            Data.Add(e)
        End Sub

        Public Overrides ReadOnly Property HasData As Boolean
            Get
                Return Data.Count > 0
            End Get
        End Property

    End Class

End Namespace
