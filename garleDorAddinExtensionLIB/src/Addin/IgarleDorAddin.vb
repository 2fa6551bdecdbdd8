Namespace Addin

    ''' <summary>
    ''' Marks a class the host registers as an add-in: every public, non-abstract class of a loaded
    ''' add-in assembly that implements it is created once and its AddinInfo read.
    ''' </summary>
    Public Interface IgarleDorAddin : Inherits Interfaces.IAddinClassInfo
    End Interface

End Namespace
