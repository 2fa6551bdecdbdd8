Namespace Addin

    ''' <summary>
    ''' The answer of a technical add-in: its lines. A property extension reads the last value of
    ''' the line titled by its key, or of the first line.
    ''' </summary>
    <Serializable()> Public Class TechnicalOutput : Inherits OutputTechnicalBase

        Public Property Data As New List(Of TechnicalDataChain)

        Public Sub New()
        End Sub

        ''' <summary>One line, titled by the price point, of that price point (open, high, low, close ...) of each candle.</summary>
        Public Sub New(Candles As Data.HistoricalDataPointChain, PricePoint As Data.HistoricalDataPoint.EnumPricePointType)
            Dim line As New TechnicalDataChain(PricePoint.ToString)
            If Candles IsNot Nothing AndAlso Candles.Data IsNot Nothing Then
                line.Data.AddRange(Candles.Data.Select(Function(c) New TechnicalOutputItem(c.GetPricePointValue(PricePoint), c.Date)))
            End If
            Add(line)
        End Sub

        Public Sub Add(e As TechnicalDataChain)
            Data.Add(e)
        End Sub

        Public Overrides Function GetOutputValue(Key As String) As Double?
            Dim chain = If(Key = Nothing, Nothing, Data.FirstOrDefault(Function(c) String.Equals(c.Title, Key, StringComparison.OrdinalIgnoreCase)))
            If chain Is Nothing Then chain = Data.FirstOrDefault
            If chain Is Nothing OrElse chain.Data.Count = 0 Then Return Nothing
            Return chain.Data.Last.Value
        End Function

        Public Overrides ReadOnly Property HasData As Boolean
            Get
                Return Data.Any(Function(c) c.Data.Count > 0)
            End Get
        End Property

    End Class

End Namespace
