Namespace Interfaces

    ''' <summary>
    ''' An input that needs the data results of the modules before it.
    ''' </summary>
    Public Interface IRequireDataReults
    End Interface

End Namespace
