Namespace Addin

    ''' <summary>
    ''' How a box add-in acts in the program (as a control panel ...).
    ''' </summary>
    <Serializable()> Public Class BoxBehavior

        Public Property BoxAddinType As BoxInput.EnumBoxAddinType

    End Class

End Namespace
