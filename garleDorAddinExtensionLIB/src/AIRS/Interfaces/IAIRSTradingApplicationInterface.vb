Namespace AIRS.Interfaces

    ''' <summary>
    ''' The program's AIRS trading application as an add-in reaches it: it keeps one brain per
    ''' signal input, and creates, trains, asks and deletes it.
    ''' </summary>
    Public Interface IAIRSTradingApplicationInterface
        Function BrainExist(e As Trading.Addin.AIRS_SignalInputBase) As Boolean
        Function DeleteBrain(e As Trading.Addin.AIRS_SignalInputBase) As Boolean
        Function GetBrainStatus(e As Trading.Addin.AIRS_SignalInputBase) As Trading.Addin.AIRS_BrainStatus
        Function CreateBrain(o As Trading.Addin.AIRS_SignalBase, e As Trading.Addin.AIRS_SignalInputBase) As Trading.Addin.AIRS_BrainStatus
        Function GetBrainAnswer(o As Trading.Addin.AIRS_SignalBase, e As Trading.Addin.AIRS_SignalInputBase) As Trading.Addin.AIRS_BrainAnswers
        Function TrainBrain(o As Trading.Addin.AIRS_SignalBase, e As Trading.Addin.AIRS_SignalInputBase) As Trading.Addin.AIRS_BrainStatus
    End Interface

End Namespace
