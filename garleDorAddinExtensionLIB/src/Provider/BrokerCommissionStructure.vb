Namespace Provider

    ''' <summary>
    ''' A broker's commission for one asset class: the fee per entry and per exit order and the
    ''' fee per share or contract; for options (IsPerContract) the fee counts per contract.
    ''' </summary>
    <Serializable()> Public Class BrokerCommissionStructure

        Public Sub New(EntryFee As Decimal, ExitFee As Decimal, EntryFeePerShareOrContract As Decimal, ExitFeePerShareOrContract As Decimal, IsPerContract As Boolean)
            Me.EntryFee = EntryFee
            Me.ExitFee = ExitFee
            Me.EntryFeePerShareOrContract = EntryFeePerShareOrContract
            Me.ExitFeePerShareOrContract = ExitFeePerShareOrContract
            Me.IsPerContract = IsPerContract
        End Sub

        Public Property EntryFee As Decimal
        Public Property ExitFee As Decimal
        Public Property EntryFeePerShareOrContract As Decimal
        Public Property ExitFeePerShareOrContract As Decimal
        Public Property IsPerContract As Boolean

        ''' <summary>The fixed fee of an entry (True) or exit (False) order.</summary>
        Public Function GetCommissionFee(IsEntry As Boolean) As Decimal
            Return If(IsEntry, EntryFee, ExitFee)
        End Function

    End Class

End Namespace
