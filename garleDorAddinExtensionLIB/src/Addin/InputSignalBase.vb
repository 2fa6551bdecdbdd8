Namespace Addin

    ''' <summary>
    ''' The input of a signal add-in: a chart input whose add-in answers with buy and sell signals.
    ''' </summary>
    <Serializable()> Public Class InputSignalBase : Inherits InputIndicatorBase

        ''' <summary>True when the signal is asked about the newest bar only (a real-time request).</summary>
        Public ReadOnly Property IsRealtimeRequest As Boolean
            Get
                Return RequestHint = EnumRequestHint.RealtimeSignal
            End Get
        End Property

        ''' <summary>True when the signal looks back over a window of candles; a signal that does overrides it.</summary>
        Public Overridable Function UsesLookBack() As Boolean
            Return False
        End Function

    End Class

End Namespace
