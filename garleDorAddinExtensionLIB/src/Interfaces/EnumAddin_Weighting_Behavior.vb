Namespace Interfaces

    ''' <summary>
    ''' Which results of a child condition a data miner that weighs strategies
    ''' (IProcessAddinsThatSupportStrategyWeighting) takes in: all, only those without errors (a true
    ''' signal) or only those with errors (a false signal).
    ''' </summary>
    Public Enum EnumAddin_Weighting_Behavior
        Always_Include = 0
        Include_With_True_Signal = 1
        Include_With_False_Signal = 2
    End Enum

End Namespace
