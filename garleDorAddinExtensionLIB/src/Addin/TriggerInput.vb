Namespace Addin

    ''' <summary>
    ''' The input of a TriggerBase add-in (a custom trigger of the price tower).
    ''' </summary>
    <Serializable()> Public Class TriggerInput : Inherits InputIndicatorBase
    End Class

End Namespace
