Namespace Addin

    ''' <summary>
    ''' The input of a SignalBase add-in.
    ''' </summary>
    <Serializable()> Public Class SignalInput : Inherits InputSignalBase
    End Class

End Namespace
