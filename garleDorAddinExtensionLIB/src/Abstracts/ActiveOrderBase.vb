Namespace Abstracts

    ''' <summary>An order that went to the broker, with what the broker last reported of its execution (Response*).</summary>
    <Serializable()> Public Class ActiveOrderBase
        Inherits OrderBase

        Public Property ResponseExecutedPrice As Decimal
        Public Property ResponseExecutedTime As DateTime
        Public Property ResponseOrderAction As enumOrderAction
        Public Property ResponseWasCancelled As Boolean
        Public Property ResponseWasSoldSHort As Boolean

    End Class

End Namespace
