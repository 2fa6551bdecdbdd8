Namespace Addin

    ''' <summary>
    ''' The answer of a price-level add-in: its levels.
    ''' </summary>
    <Serializable()> Public Class PriceLevelOutput : Inherits OutputTechnicalBase

        Public Property Data As New List(Of PriceLevelOutputItem)

        ' Kept as Object so that the class also loads where WPF is missing (the tests under Mono).
        <NonSerialized()> Private _Pen As Object

        ''' <summary>The pen the levels are drawn with.</summary>
        Public Property Pen As System.Windows.Media.Pen
            Get
                Return CType(_Pen, System.Windows.Media.Pen)
            End Get
            Set(value As System.Windows.Media.Pen)
                _Pen = value
            End Set
        End Property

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
