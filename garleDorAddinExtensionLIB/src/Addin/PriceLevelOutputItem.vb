Namespace Addin

    ''' <summary>
    ''' One price level: the price and the time it was found at.
    ''' </summary>
    <Serializable()> Public Class PriceLevelOutputItem

        Public Sub New()
        End Sub

        Public Sub New(Value As Decimal, [Date] As Date)
            Me.Value = Value
            Me.Date = [Date]
        End Sub

        Public Property Value As Decimal
        Public Property [Date] As Date
        Public Property Title As String

    End Class

End Namespace
