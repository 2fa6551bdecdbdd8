Namespace Abstracts

    <Serializable()> Public Class BracketOrderPricePoint
        Inherits BaseAbstract

        Public Enum EnumOrderLegMenuOptions
            Configure_Strategy
            Add_Contingent_Entry
            Add_Contingent_Target
            Add_Contingent_Stop_Loss
            Add_Parallel_Entry
            Add_Parallel_Target
            Add_Parallel_Stop_Loss
            Remove
            Remove_All
            Relative_To
            Pending_Behavior
            Rejection_Behavior
            Cancellation_Behavior
        End Enum

    End Class

End Namespace
