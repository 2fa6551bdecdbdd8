Namespace Addin

    ''' <summary>
    ''' The base of a property extension: GetData(PropertyExtensionInput-derived) answers with the
    ''' value the host writes into the target property (PropertyExtensionOutput).
    ''' </summary>
    <Serializable()> Public MustInherit Class PropertyExtensionBase : Inherits AddinBase
    End Class

End Namespace
