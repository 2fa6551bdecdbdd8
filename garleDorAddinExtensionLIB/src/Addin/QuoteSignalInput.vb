Namespace Addin

    ''' <summary>
    ''' The input of a QuoteSignalBase add-in, which decides on the current quote of Symbol.
    ''' </summary>
    <Serializable()> Public Class QuoteSignalInput : Inherits InputBase
    End Class

End Namespace
