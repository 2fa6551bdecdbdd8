Namespace Interfaces

    ''' <summary>
    ''' A data miner that weighs the results of the child strategies.
    ''' </summary>
    Public Interface IProcessAddinsThatSupportStrategyWeighting
    End Interface

End Namespace
