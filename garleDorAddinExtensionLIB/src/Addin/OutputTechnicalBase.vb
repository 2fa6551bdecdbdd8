Namespace Addin

    ''' <summary>
    ''' The output of an add-in that charts or signals: it may carry the colour its flags are drawn in.
    ''' </summary>
    <Serializable()> Public Class OutputTechnicalBase : Inherits OutputBase

        Public Property Flag_Color As System.Windows.Media.Color

    End Class

End Namespace
