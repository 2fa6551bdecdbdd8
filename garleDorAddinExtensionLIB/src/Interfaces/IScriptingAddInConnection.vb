Namespace Interfaces

    ''' <summary>
    ''' The object a user script receives; it may carry the script's own settings.
    ''' </summary>
    Public Interface IScriptingAddInConnection
    End Interface

End Namespace
