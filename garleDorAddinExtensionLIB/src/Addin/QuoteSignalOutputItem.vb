Namespace Addin

    ''' <summary>
    ''' The decision of a quote signal on the current quote.
    ''' </summary>
    <Serializable()> Public Class QuoteSignalOutputItem

        Public Sub New()
        End Sub

        Public Sub New(SignalType As SignalOutputItem.EnumSignalType)
            Me.SignalType = SignalType
        End Sub

        Public Property SignalType As SignalOutputItem.EnumSignalType
        Public Property Value As Decimal
        Public Property [Date] As Date = Now

    End Class

End Namespace
