Namespace Addin

    ''' <summary>
    ''' The output of an add-in that charts or signals: it may carry the colour its flags are drawn in.
    ''' </summary>
    <Serializable()> Public Class OutputTechnicalBase : Inherits OutputBase

        Public Property Flag_Color As System.Windows.Media.Color

        ''' <summary>True when the output holds something to chart; an output that carries data says so.</summary>
        Public Overridable ReadOnly Property HasData As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

End Namespace
