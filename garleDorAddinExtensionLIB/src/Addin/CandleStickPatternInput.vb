Namespace Addin

    ''' <summary>
    ''' The input of a CandleStickPatternBase or ChartPatternBase add-in.
    ''' </summary>
    <Serializable()> Public Class CandleStickPatternInput : Inherits InputIndicatorBase

        ' Kept as Object so that the class also loads where WPF is missing (the tests under Mono).
        Private _Flag_Color As Object

        ''' <summary>The colour the pattern's flags are drawn in; the add-in copies it to its output.</summary>
        Public Property Flag_Color As System.Windows.Media.Color
            Get
                Return If(_Flag_Color Is Nothing, Nothing, CType(_Flag_Color, System.Windows.Media.Color))
            End Get
            Set(value As System.Windows.Media.Color)
                _Flag_Color = value
            End Set
        End Property

    End Class

End Namespace
