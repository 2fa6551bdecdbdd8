Namespace Addin

    ''' <summary>
    ''' The input of a BoxAddinBase add-in (a control panel box); Behavior says how the box acts.
    ''' </summary>
    <Serializable()> Public Class BoxInput : Inherits InputBase

        Public Enum EnumBoxAddinType
            ControlPanel = 0
        End Enum

        Public Property BoxType As EnumBoxAddinType

        Public Overridable ReadOnly Property Behavior As BoxBehavior
            Get
                Return New BoxBehavior With {.BoxAddinType = BoxType}
            End Get
        End Property

    End Class

End Namespace
