Namespace Interfaces

    ''' <summary>
    ''' A data part that serves option-chain strikes.
    ''' </summary>
    Public Interface IRequestOptionChainStrikes
    End Interface

End Namespace
