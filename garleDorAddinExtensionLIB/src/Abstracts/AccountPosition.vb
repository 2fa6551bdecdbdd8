Namespace Abstracts

    <Serializable()> Public Class AccountPosition
        Inherits BaseAbstract

        Public Enum EnumLongShort
            [Short]
            [Long]
        End Enum

    End Class

End Namespace
