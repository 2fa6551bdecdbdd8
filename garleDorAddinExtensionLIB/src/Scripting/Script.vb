Namespace Scripting

    ''' <summary>
    ''' A script as the program keeps it (saved as garleDor.Scripting.Script).
    ''' </summary>
    <Serializable()> Public Class Script : Inherits ScriptBase

        Public Sub New()
        End Sub

        ''' <summary>A script holding the saved values of e (code, language, compiler and watch settings).</summary>
        Public Sub New(e As ScriptBase)
            If e IsNot Nothing Then CopyFrom(e)
        End Sub

    End Class

End Namespace
