Namespace Interfaces

    ''' <summary>
    ''' A view that asks its host for the add-in editor context.
    ''' </summary>
    Public Interface IRequestAddinEditorContext

        Function GetAddinEditorContext() As Addin.AddinEditorContext
        Event OnRequestAddinContext(ByRef obj As Addin.AddinEditorContext)
    End Interface

End Namespace
