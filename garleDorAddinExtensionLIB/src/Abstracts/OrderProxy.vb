Namespace Abstracts

    ''' <summary>
    ''' The order an add-in runs for, as the host hands it to the input, with what the broker last
    ''' reported of its execution.
    ''' </summary>
    <Serializable()> Public Class OrderProxy

        Public Property AssociatedOrder As Order

        Private _OrderGUID As String
        ''' <summary>The order (leg) asked about: set explicitly, or the associated order itself.</summary>
        Public Property OrderGUID As String
            Get
                If _OrderGUID IsNot Nothing OrElse AssociatedOrder Is Nothing Then Return _OrderGUID
                Return AssociatedOrder.ItemGUID
            End Get
            Set(value As String)
                _OrderGUID = value
            End Set
        End Property

        ''' <summary>A related leg of the same order tree to look up.</summary>
        Public Property RelativeGUID As String

        Public Sub New()
        End Sub

        Public Sub New(AssociatedOrder As Order)
            Me.AssociatedOrder = AssociatedOrder
        End Sub

        Public ReadOnly Property ParentGUID As String
            Get
                Return If(AssociatedOrder Is Nothing, Nothing, AssociatedOrder.ParentGUID)
            End Get
        End Property

        Public ReadOnly Property RootOrderGUID As String
            Get
                Return If(AssociatedOrder Is Nothing, Nothing, AssociatedOrder.RootOrderGUID)
            End Get
        End Property

        Public ReadOnly Property HasOrderInfo As Boolean
            Get
                Return AssociatedOrder IsNot Nothing
            End Get
        End Property

        Private ReadOnly Property Entry As Order
            Get
                If AssociatedOrder Is Nothing Then Return Nothing
                Return AssociatedOrder
            End Get
        End Property

        Public ReadOnly Property EntryExecutedPrice As Decimal
            Get
                Return If(Entry Is Nothing, 0D, Entry.ResponseExecutedPrice)
            End Get
        End Property

        Public ReadOnly Property EntryExecutedTime As DateTime
            Get
                Return If(Entry Is Nothing, Nothing, Entry.ResponseExecutedTime)
            End Get
        End Property

        Public ReadOnly Property ExecutedOrderWasSoldSHort As Boolean
            Get
                Return Entry IsNot Nothing AndAlso Entry.ResponseWasSoldSHort
            End Get
        End Property

        ''' <summary>Whether the entry has executed (it has a price).</summary>
        Public ReadOnly Property HasEntryInfo As Boolean
            Get
                Return EntryExecutedPrice > 0
            End Get
        End Property

    End Class

End Namespace
