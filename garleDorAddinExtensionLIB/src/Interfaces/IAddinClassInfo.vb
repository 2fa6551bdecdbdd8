Namespace Interfaces

    ''' <summary>
    ''' An add-in class: the host reads its catalogue entry through AddinInfo.
    ''' </summary>
    Public Interface IAddinClassInfo

        ReadOnly Property AddinInfo As Addin.AddinClassInfo
    End Interface

End Namespace
