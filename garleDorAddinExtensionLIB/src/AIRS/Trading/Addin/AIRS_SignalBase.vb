Namespace AIRS.Trading.Addin

    ''' <summary>
    ''' The base of an AIRS signal add-in: it describes its brain and hands the program the rows the
    ''' brain learns from and the rows it answers; the program (AIRS trading application) builds,
    ''' trains and asks the network.
    ''' </summary>
    <Serializable()> Public MustInherit Class AIRS_SignalBase : Inherits garleDor.Addin.SignalBase

        Public MustOverride Function GetNetworkStructure(e As AIRS_SignalInputBase) As AIRS_NetworkStructure
        Public MustOverride Function GetTrainingData(e As AIRS_SignalInputBase) As AIRS_BrainData
        Public MustOverride Function GetCurrentStateData(e As AIRS_SignalInputBase) As AIRS_BrainData

    End Class

End Namespace
