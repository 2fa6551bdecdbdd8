Namespace Abstracts

    ''' <summary>
    ''' A symbol's limit order book (level 2): its bid and ask levels, best first, and when it was
    ''' received.
    ''' </summary>
    <Serializable()> Public Class LimitOrderBook
        Inherits SubscriptionObject

        Public Property Quote As New Quote
        Public Property Bids As New List(Of LOBSide)
        Public Property Asks As New List(Of LOBSide)
        Public Property Received As DateTime = Now
        ''' <summary>How many price levels per side are asked for.</summary>
        Public Property Depth As Integer

        ''' <summary>Whether both sides have levels.</summary>
        Public Function HasDepthPopulated() As Boolean
            Return Bids.Any AndAlso Asks.Any
        End Function

        ''' <summary>Whether a level (side, price or size) differs from the book e (a snapshot worth keeping).</summary>
        Public Function HasStreamingChanges(e As LimitOrderBook) As Boolean
            If e Is Nothing Then Return True
            Dim same = Function(a As List(Of LOBSide), b As List(Of LOBSide)) a.Count = b.Count AndAlso
                           a.Zip(b, Function(x, y) x.Price = y.Price AndAlso x.Size = y.Size).All(Function(t) t)
            Return Not (same(Bids, e.Bids) AndAlso same(Asks, e.Asks))
        End Function

        Public Sub New()
        End Sub

        Public Sub New(symbol As String)
            Quote = New Quote(symbol)
        End Sub

        Public Overrides Function IsTheSame(e As BaseAbstract) As Boolean
            Dim b = TryCast(e, LimitOrderBook)
            Return b IsNot Nothing AndAlso Quote IsNot Nothing AndAlso Quote.IsTheSame(b.Quote)
        End Function

        ''' <summary>The levels of one side; both sides (bids then asks) for None.</summary>
        Public Function Side(e As LOBSide.EnumLOBSideType) As List(Of LOBSide)
            Select Case e
                Case LOBSide.EnumLOBSideType.Bid : Return Bids
                Case LOBSide.EnumLOBSideType.Ask : Return Asks
                Case Else : Return Bids.Concat(Asks).ToList
            End Select
        End Function

    End Class

End Namespace
