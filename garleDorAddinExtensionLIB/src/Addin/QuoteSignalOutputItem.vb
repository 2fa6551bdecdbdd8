Namespace Addin

    ''' <summary>
    ''' The decision of a quote signal on the current quote.
    ''' </summary>
    <Serializable()> Public Class QuoteSignalOutputItem : Inherits TechnicalOutputItem

        Public Sub New()
            Me.Date = Now
        End Sub

        Public Sub New(SignalType As SignalOutputItem.EnumSignalType)
            Me.New()
            Me.SignalType = SignalType
        End Sub

        Public Property SignalType As SignalOutputItem.EnumSignalType

    End Class

End Namespace
