Namespace Interfaces

    ''' <summary>
    ''' An input that jumps to or marks a strategy module.
    ''' </summary>
    Public Interface IDirectModuleBehaviorForAddin

        Function GetSessionKeyName() As String
        Function IsModuleMatch(e As Addin.InputBase) As Boolean
        Function IsModuleMatchByKey(iKey As String) As Boolean
        Function IsModuleTarget() As Boolean
    End Interface

End Namespace
