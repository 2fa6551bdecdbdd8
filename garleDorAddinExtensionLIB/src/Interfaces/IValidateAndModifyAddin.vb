Namespace Interfaces

    ''' <summary>
    ''' An add-in class that checks and adjusts an entry of its add-in list.
    ''' </summary>
    Public Interface IValidateAndModifyAddin

        Function ValidateAndModifyAddin(e As Addin.AddinClassInfo) As Boolean
    End Interface

End Namespace
