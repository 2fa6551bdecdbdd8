Namespace Interfaces

    ''' <summary>
    ''' A symbol selector whose result the dialog applies directly.
    ''' </summary>
    Public Interface ICanSetSymbolSelectorDirectly
    End Interface

End Namespace
