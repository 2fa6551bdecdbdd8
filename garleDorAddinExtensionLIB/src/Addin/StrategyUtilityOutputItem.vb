Namespace Addin

    ''' <summary>
    ''' One item of a utility's answer; Type tells the host what it carries.
    ''' </summary>
    <Serializable()> Public MustInherit Class StrategyUtilityOutputItem : Inherits Abstracts.SuperBaseAbstract

        Public Enum EnumStrategyUtilityOutputItemType
            Status = 0
            KeyValuePair
            OrderAdjustment
            OrderCommand
            OrderCancelCommand
        End Enum

        Public MustOverride ReadOnly Property Type As EnumStrategyUtilityOutputItemType

    End Class

End Namespace
