Namespace Abstracts

    ''' <summary>The commands an order manager can give for an order: cancel it, cancel all, modify it.</summary>
    <Serializable()> Public Class OrderCommand
        Inherits BaseAbstract

        Public Enum EnumOrderCommands
            Cancel
            CancelAll
            Modify
        End Enum

    End Class

End Namespace
