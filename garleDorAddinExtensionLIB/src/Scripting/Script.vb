Namespace Scripting

    ''' <summary>
    ''' A script as the program keeps it (saved as garleDor.Scripting.Script).
    ''' </summary>
    <Serializable()> Public Class Script : Inherits ScriptBase
    End Class

End Namespace
