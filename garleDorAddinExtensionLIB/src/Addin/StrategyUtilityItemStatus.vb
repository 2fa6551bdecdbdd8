Namespace Addin

    ''' <summary>
    ''' A yes/no answer of a utility: the condition the utility stands for holds (True) or not.
    ''' </summary>
    <Serializable()> Public Class StrategyUtilityItemStatus : Inherits StrategyUtilityOutputItem

        Public Sub New()
        End Sub

        Public Sub New(Value As Boolean)
            Me.Value = Value
        End Sub

        Public Property Value As Boolean

        Public Overrides ReadOnly Property Type As EnumStrategyUtilityOutputItemType
            Get
                Return EnumStrategyUtilityOutputItemType.Status
            End Get
        End Property

    End Class

End Namespace
