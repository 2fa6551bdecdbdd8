Namespace Addin

    ''' <summary>
    ''' The answer of a data miner: its findings.
    ''' </summary>
    <Serializable()> Public Class DataMinerOutput : Inherits OutputTechnicalBase

        Public Property Data As New List(Of SignalOutputItem)

        Public Overrides Function GetOutputValue(Key As String) As Double?
            If Data.Count = 0 Then Return Nothing
            Return CDbl(Data.Last.Value)
        End Function

    End Class

End Namespace
