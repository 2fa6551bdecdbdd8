Namespace Addin

    ''' <summary>
    ''' The base of a technical add-in (an indicator): GetData(TechnicalInput-derived) answers with a
    ''' TechnicalOutput.
    ''' </summary>
    <Serializable()> Public MustInherit Class TechnicalBase : Inherits AddinBase
    End Class

End Namespace
