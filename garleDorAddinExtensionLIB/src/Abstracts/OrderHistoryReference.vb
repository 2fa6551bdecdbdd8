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

        ''' <summary>What an entry records besides an execution report, e.g. a position that the root order counts.</summary>
        Public Enum EnumSpinOffType
            None
            AccountPositionCounter
        End Enum

        Public Property Type As EnumSpinOffType = EnumSpinOffType.None

        ''' <summary>The value the entry's Type records (for AccountPositionCounter the symbol and long/short pair).</summary>
        Public Property SpinOff As Object

        Public Function GetEnumSpinOff(Of T)() As T
            Return CType(SpinOff, T)
        End Function

        ''' <summary>The GUID of the order this entry is a copy of.</summary>
        Public ReadOnly Property OrderGUID As String
            Get
                Return ItemGUID
            End Get
        End Property

        ''' <summary>The GUID of the order that this order was sent to cancel and replace.</summary>
        Public Property CancelReplaceID As String

        ''' <summary>Cancels the order this entry records (a folder's history is cancelled with the folder).</summary>
        Public Sub CancelOrderHistory()
            RequestCancel()
        End Sub

    End Class

End Namespace
