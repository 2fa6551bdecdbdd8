Namespace Addin

    ''' <summary>
    ''' A named value a utility reports (read by property extensions through the key).
    ''' </summary>
    <Serializable()> Public Class StrategyUtilityItemKeyValuePair : Inherits StrategyUtilityOutputItem

        Public Sub New()
        End Sub

        Public Sub New(Key As String, Value As Object)
            Me.Key = Key
            Me.Value = Value
        End Sub

        Public Property Key As String
        Public Property Value As Object

        Public Overrides ReadOnly Property Type As EnumStrategyUtilityOutputItemType
            Get
                Return EnumStrategyUtilityOutputItemType.KeyValuePair
            End Get
        End Property

    End Class

End Namespace
