Namespace Interfaces

    ''' <summary>
    ''' Asks listeners whether a property-extension handler exists for an object (data form).
    ''' </summary>
    Public Interface IInputPropertyExtenderHandlerTest

        Event OnInputPropertyExtenderHandlerTest(d As Object, ByRef HasHandler As Boolean)
    End Interface

End Namespace
