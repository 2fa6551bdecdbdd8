Namespace Addin

    ''' <summary>
    ''' The result of one child condition handed to a data miner: its output (DataSource), its input
    ''' and its status.
    ''' </summary>
    Public Class DataMiningSource

        Public Property DataSource As Object
        Public Property Input As InputBase
        Public Property ConditionStatus As Abstracts.MarketConditionStatus

    End Class

End Namespace
