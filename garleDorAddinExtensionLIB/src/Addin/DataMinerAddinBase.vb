Namespace Addin

    ''' <summary>
    ''' The base of a data miner: GetData(DataMinerInput-derived) reads the child conditions' results
    ''' and answers with a DataMinerOutput.
    ''' </summary>
    <Serializable()> Public MustInherit Class DataMinerAddinBase : Inherits AddinBase
    End Class

End Namespace
