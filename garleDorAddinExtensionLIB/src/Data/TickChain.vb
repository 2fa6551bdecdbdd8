Namespace Data

    ''' <summary>The recent ticks of a symbol, at most MaxTicks of them.</summary>
    <Serializable()> Public Class TickChain
        Inherits Abstracts.SubscriptionObject

        Public Property Symbol As String
        Public Property MaxTicks As Integer
        Public Property Items As New List(Of Tick)

        Public Sub New()
        End Sub

        Public Sub New(Symbol As String)
            Me.Symbol = Symbol
        End Sub

    End Class

End Namespace
