Namespace Interfaces

    ''' <summary>
    ''' Asks listeners whether a property shows the property-extension control (data form).
    ''' </summary>
    Public Interface IOnCanShowPropertyExtensionControlRequest

        Event OnCanShowPropertyExtensionControlRequest(p As Data.PropertyInfoShell, o As Object, ByRef Show As Boolean)
    End Interface

End Namespace
