Namespace Abstracts

    <Serializable()> Public Class OrderCommand
        Inherits BaseAbstract

        Public Enum EnumOrderCommands
            Cancel
            CancelAll
            Modify
        End Enum

    End Class

End Namespace
