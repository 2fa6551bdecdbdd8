Namespace Interfaces

    ''' <summary>
    ''' An input whose symbol the host fills from the order's quote when empty.
    ''' </summary>
    Public Interface IQuoteSymbol

        Property Symbol As String
    End Interface

End Namespace
