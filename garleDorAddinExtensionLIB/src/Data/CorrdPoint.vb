Namespace Data

    ''' <summary>A point of a chart: X is a time value (MarketMath.DateToValue), Y a price.</summary>
    <Serializable()> Public Class CorrdPoint

        Public Property X As Decimal
        Public Property Y As Decimal

        Public Sub New()
        End Sub

        Public Sub New(X As Decimal, Y As Decimal)
            Me.X = X
            Me.Y = Y
        End Sub

    End Class

End Namespace
