Namespace Interfaces

    ''' <summary>
    ''' Asks listeners for the property extenders of a property (data form).
    ''' </summary>
    Public Interface IInputPropertyExtenderRequest

        Event OnInputPropertyExtenderRequest(l As List(Of Addin.InputPropertyExtender), o As Object, p As Data.PropertyInfoShell)
    End Interface

End Namespace
