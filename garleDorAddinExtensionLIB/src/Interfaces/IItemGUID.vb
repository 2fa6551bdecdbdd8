Namespace Interfaces

    ''' <summary>
    ''' An object identified by a GUID.
    ''' </summary>
    Public Interface IItemGUID

        Property ItemGUID As String
    End Interface

End Namespace
