Namespace Scripting

    ''' <summary>
    ''' A script run as a market condition or by a script add-in: it knows whether it runs live or in
    ''' the editor, and whether a watched file changed its code (CodeChanged, LastChanged).
    ''' </summary>
    <Serializable()> Public Class ScriptMC : Inherits Script

        Public Property Runtime_Mode As Addin.AddInConnectionBase.EnumRuntimeMode
        Public Property CodeChanged As Boolean
        Public Property LastChanged As Date

        Public Sub New()
        End Sub

        Public Sub New(e As ScriptBase)
            MyBase.New(e)
        End Sub

    End Class

End Namespace
