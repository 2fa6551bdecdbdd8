Namespace Addin

    ''' <summary>
    ''' The base of a custom trigger of the price tower: GetData(TriggerInput-derived) answers with
    ''' a TriggerOutput. The host hands it its data route first (SetDataSourceContext).
    ''' </summary>
    <Serializable()> Public MustInherit Class TriggerBase : Inherits AddinBase

        Public Property DataSourceContext As New Data.DataSourceContext

        Public Sub SetDataSourceContext(e As Data.DataSourceContext)
            If e Is Nothing Then Return
            If DataSourceContext Is Nothing Then DataSourceContext = New Data.DataSourceContext
            DataSourceContext.CopyFrom(e)
        End Sub

        ''' <summary>The part of an order a trigger is offered for (the price tower's entry, stop-loss or target point, or the order alone).</summary>
        Public Enum EnumOrderLegType
            Order_Leg_Only
            Entry
            StopLoss
            Target
        End Enum

        ''' <summary>True when the trigger applies to an order leg of the given type; all by default.</summary>
        Public Overridable Function Triggers(e As EnumOrderLegType) As Boolean
            Return True
        End Function

    End Class

End Namespace
