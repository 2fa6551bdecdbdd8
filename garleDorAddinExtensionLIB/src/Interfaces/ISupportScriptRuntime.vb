Namespace Interfaces

    ''' <summary>
    ''' An input that runs a user script and hands out the script's connection object.
    ''' </summary>
    Public Interface ISupportScriptRuntime

        Function GetScriptInputObject() As IScriptingAddInConnection
    End Interface

End Namespace
