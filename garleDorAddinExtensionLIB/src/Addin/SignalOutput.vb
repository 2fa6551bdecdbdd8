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
