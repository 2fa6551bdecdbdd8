Namespace AIRS.Trading.Addin

    ''' <summary>The brain's answers, one row of outputs per input row's time, or the errors.</summary>
    <Serializable()> Public Class AIRS_BrainAnswers

        Public Property Errors As New Abstracts.Errors
        Public Property Answers As New Dictionary(Of Date, List(Of Double))

        Public Sub AddAnswersRow(Key As Date, Outputs As List(Of Double))
            Answers(Key) = Outputs
        End Sub

    End Class

End Namespace
