Namespace Addin

    ''' <summary>
    ''' The answer of a custom trigger: whether its price condition is met, and the price it sets.
    ''' </summary>
    <Serializable()> Public Class TriggerOutput : Inherits OutputBase

        Public Property PriceConditionMet As Boolean
        Public Property Price As Decimal

        Public Overrides Function GetOutputValue(Key As String) As Double?
            Return CDbl(Price)
        End Function

    End Class

End Namespace
