Namespace Addin

    ''' <summary>
    ''' The answer of a price-level add-in: its levels.
    ''' </summary>
    <Serializable()> Public Class PriceLevelOutput : Inherits OutputTechnicalBase

        Public Property Data As New List(Of PriceLevelOutputItem)

        Public Sub Add(e As PriceLevelOutputItem)
            Data.Add(e)
        End Sub

        Public Overrides Function GetOutputValue(Key As String) As Double?
            If Data.Count = 0 Then Return Nothing
            Return CDbl(Data.Last.Value)
        End Function

        Public Overrides ReadOnly Property HasData As Boolean
            Get
                Return Data.Count > 0
            End Get
        End Property

    End Class

End Namespace
