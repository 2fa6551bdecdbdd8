Namespace Addin

    ''' <summary>
    ''' The input object a user script receives; it knows whether the script runs live or in the editor.
    ''' </summary>
    <Serializable()> Public Class ScriptInputBase : Inherits InputBase

        Public Property Runtime_Mode As AddInConnectionBase.EnumRuntimeMode

    End Class

End Namespace
