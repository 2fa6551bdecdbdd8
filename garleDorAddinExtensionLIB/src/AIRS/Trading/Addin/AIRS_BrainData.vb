Namespace AIRS.Trading.Addin

    ''' <summary>
    ''' Rows for a brain, by time: the inputs and, for training, the outputs it should learn; or the
    ''' errors that kept the add-in from building them.
    ''' </summary>
    <Serializable()> Public Class AIRS_BrainData

        Public Property Errors As New Abstracts.Errors
        Public Property InputRows As New Dictionary(Of Date, List(Of Double))
        Public Property OutputRows As New Dictionary(Of Date, List(Of Double))

    End Class

End Namespace
