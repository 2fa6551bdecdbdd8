Namespace Addin

    ''' <summary>
    ''' The answer of a signal add-in: its signals in time order. The newest signal is the one a
    ''' condition acts on; its value is what a property extension reads.
    ''' </summary>
    <Serializable()> Public Class SignalOutput : Inherits OutputTechnicalBase

        Public Property Data As New List(Of SignalOutputItem)

        Public Sub Add(e As SignalOutputItem)
            Data.Add(e)
        End Sub

        ''' <summary>The newest signal, Nothing when there is none.</summary>
        Public ReadOnly Property LastSignal As SignalOutputItem
            Get
                Return Data.LastOrDefault
            End Get
        End Property

        ''' <summary>
        ''' Whether the newest signal fired on the candle Bar (at its time, or later for a signal
        ''' stamped with the time a quote fired it) and is of the type the input asks for
        ''' (Wanted.Signals); without a choice, or with both buy and sell, any signal counts.
        ''' </summary>
        Public Function HasSignalOn(Bar As Data.HistoricalDataPoint, Wanted As Interfaces.IAddinInputSignals) As Boolean
            Dim s = LastSignal
            If Bar Is Nothing OrElse s Is Nothing OrElse s.Date < Bar.Date OrElse s.SignalType = SignalOutputItem.EnumSignalType.None Then Return False
            If Wanted Is Nothing OrElse Wanted.Signals = SignalOutputItem.EnumSignalType.None OrElse Wanted.Signals = SignalOutputItem.EnumSignalType.Buy_Sell Then Return True
            Return s.SignalType = Wanted.Signals
        End Function

        Public Overrides Function GetOutputValue(Key As String) As Double?
            If Data.Count = 0 Then Return Nothing
            Return CDbl(Data.Last.Value)
        End Function

        Public Overrides ReadOnly Property HasData As Boolean
            Get
                Return Data.Count > 0
            End Get
        End Property

    End Class

End Namespace
