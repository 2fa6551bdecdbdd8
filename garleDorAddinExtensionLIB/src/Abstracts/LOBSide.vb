Namespace Abstracts

    <Serializable()> Public Class LOBSide
        Inherits BaseAbstract

        Public Enum EnumLOBSideType
            Ask
            None
        End Enum

    End Class

End Namespace
