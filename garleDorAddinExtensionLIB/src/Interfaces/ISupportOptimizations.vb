Namespace Interfaces

    ''' <summary>
    ''' An object whose numeric properties the optimiser may vary.
    ''' </summary>
    Public Interface ISupportOptimizations
    End Interface

End Namespace
