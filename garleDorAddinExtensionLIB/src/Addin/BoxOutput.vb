Namespace Addin

    ''' <summary>
    ''' The answer of a box add-in: how the box acts.
    ''' </summary>
    <Serializable()> Public Class BoxOutput : Inherits OutputBase

        Public Property Behavior As BoxBehavior

    End Class

End Namespace
