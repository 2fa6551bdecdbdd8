Namespace Addin

    ''' <summary>
    ''' One finding of a data miner: a value, the time it belongs to and the signal it stands for.
    ''' </summary>
    <Serializable()> Public Class DataMinerOutputItem

        Public Sub New()
        End Sub

        Public Sub New(Value As Decimal, [Date] As Date, SignalType As SignalOutputItem.EnumSignalType)
            Me.Value = Value
            Me.Date = [Date]
            Me.SignalType = SignalType
        End Sub

        Public Property Value As Decimal
        Public Property [Date] As Date
        Public Property SignalType As SignalOutputItem.EnumSignalType

    End Class

End Namespace
