Namespace Addin

    ''' <summary>
    ''' The base of a quote signal: GetData(QuoteSignalInput-derived) decides on the current quote
    ''' and answers with a QuoteSignalOutput.
    ''' </summary>
    <Serializable()> Public MustInherit Class QuoteSignalBase : Inherits AddinBase
    End Class

End Namespace
