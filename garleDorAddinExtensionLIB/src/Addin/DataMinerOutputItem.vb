Namespace Addin

    ''' <summary>
    ''' One finding of a data miner: a signal with a value and the time it belongs to; a data miner's
    ''' output takes these and plain signals alike.
    ''' </summary>
    <Serializable()> Public Class DataMinerOutputItem : Inherits SignalOutputItem

        Public Sub New()
        End Sub

        Public Sub New(Value As Decimal, [Date] As Date, SignalType As SignalOutputItem.EnumSignalType)
            MyBase.New(Value, [Date], SignalType)
        End Sub

    End Class

End Namespace
