Namespace Addin

    ''' <summary>
    ''' The input of a DataMinerAddinBase add-in, which reads the results of the child conditions.
    ''' </summary>
    <Serializable()> Public Class DataMinerInput : Inherits InputBase

        ''' <summary>The child results the host hands the data miner.</summary>
        <Attributes.HideFormMember()> Public Property DataSource As New List(Of DataMiningSource)

    End Class

End Namespace
