Namespace AIRS.Trading.Addin

    ''' <summary>
    ''' The state of a brain as the program reports it; the values follow the network status of
    ''' SylaTro.AI, which the program converts by value.
    ''' </summary>
    <Serializable()> Public Class AIRS_BrainStatus

        Public Enum EnumStatus
            Offline
            Does_Not_Exist
            Training
            Ready_Not_Trained
            Ready
            Data_Not_Ready
            Unknown
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(Status As EnumStatus)
            Me.Status = Status
        End Sub

        Public Property Status As EnumStatus = EnumStatus.Does_Not_Exist

        Public Function IsTraining() As Boolean
            Return Status = EnumStatus.Training
        End Function

    End Class

End Namespace
