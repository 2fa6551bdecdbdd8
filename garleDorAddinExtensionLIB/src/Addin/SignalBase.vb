Namespace Addin

    ''' <summary>
    ''' The base of a signal add-in: GetData(SignalInput-derived) answers with a SignalOutput.
    ''' </summary>
    <Serializable()> Public MustInherit Class SignalBase : Inherits AddinBase
    End Class

End Namespace
