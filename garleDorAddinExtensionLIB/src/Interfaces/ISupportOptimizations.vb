Namespace Interfaces

    ''' <summary>
    ''' An object whose numeric properties the optimiser may vary: the optimisation set for each property by name.
    ''' </summary>
    Public Interface ISupportOptimizations
        Property Optimizations As Dictionary(Of String, Abstracts.OptimizationSetting)
        Function OptimizationExist(PropertyName As String) As Boolean
    End Interface

End Namespace
