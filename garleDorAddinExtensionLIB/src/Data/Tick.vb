Namespace Data

    ''' <summary>One trade print of a symbol taken from a quote: price, volume, time and the move against the previous tick.</summary>
    <Serializable()> Public Class Tick
        Inherits Abstracts.BaseAbstract

        Public Property Price As Decimal
        Public Property Volume As Long
        Public Property Time As DateTime
        Public Property ChangeState As Abstracts.Quote.EnumChangeState

        Public Sub New()
        End Sub

        Public Sub New(q As Abstracts.Quote, Previous As Tick)
            Price = q.lastTrade
            Volume = q.volume
            Time = If(q.DateTime = Nothing, Now, q.DateTime)
            If Previous IsNot Nothing Then
                ChangeState = If(Price > Previous.Price, Abstracts.Quote.EnumChangeState.Increasing,
                                 If(Price < Previous.Price, Abstracts.Quote.EnumChangeState.Decreasing, Abstracts.Quote.EnumChangeState.Unchanged))
            End If
        End Sub

    End Class

End Namespace
