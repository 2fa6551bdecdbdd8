Namespace Addin

    ''' <summary>
    ''' The output of an add-in that charts or signals: it may carry the colour its flags are drawn in.
    ''' </summary>
    <Serializable()> Public Class OutputTechnicalBase : Inherits OutputBase

        ' Kept as Object so that the class also loads where WPF is missing (the tests under Mono).
        Private _Flag_Color As Object

        Public Property Flag_Color As System.Windows.Media.Color
            Get
                Return If(_Flag_Color Is Nothing, Nothing, CType(_Flag_Color, System.Windows.Media.Color))
            End Get
            Set(value As System.Windows.Media.Color)
                _Flag_Color = value
            End Set
        End Property

        ''' <summary>True when the output holds something to chart; an output that carries data says so.</summary>
        Public Overridable ReadOnly Property HasData As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

End Namespace
