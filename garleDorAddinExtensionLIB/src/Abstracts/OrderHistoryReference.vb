Namespace Abstracts

    ''' <summary>
    ''' One execution report kept in an order's history: a copy of the leg (side, status, quantities,
    ''' price, times) as the broker reported it.
    ''' </summary>
    <Serializable()> Public Class OrderHistoryReference
        Inherits Order

        Public Sub New()
        End Sub

        Public Sub New(e As OrderBase)
            If e Is Nothing Then Exit Sub
            CopyFrom(e)
            Quote = e.Quote
        End Sub

    End Class

End Namespace
