Namespace Interfaces

    ''' <summary>
    ''' A form that tells when its data changed.
    ''' </summary>
    Public Interface IFormDataChanged

        Event OnFormChanged()
    End Interface

End Namespace
