Namespace Interfaces

    ''' <summary>
    ''' An input that property extensions leave alone.
    ''' </summary>
    Public Interface IIgnorePropertyExtensionInput
    End Interface

End Namespace
