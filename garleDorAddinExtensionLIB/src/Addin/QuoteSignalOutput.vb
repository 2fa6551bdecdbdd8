Namespace Addin

    ''' <summary>
    ''' The answer of a quote signal: one decision (Data).
    ''' </summary>
    <Serializable()> Public Class QuoteSignalOutput : Inherits OutputTechnicalBase

        Public Property Data As New QuoteSignalOutputItem

        Public Overrides Function GetOutputValue(Key As String) As Double?
            If Data Is Nothing Then Return Nothing
            Return CDbl(Data.Value)
        End Function

    End Class

End Namespace
