Namespace Addin

    ''' <summary>
    ''' The input of a TechnicalBase add-in (an indicator drawn on a chart).
    ''' </summary>
    <Serializable()> Public Class TechnicalInput : Inherits InputIndicatorBase
    End Class

End Namespace
