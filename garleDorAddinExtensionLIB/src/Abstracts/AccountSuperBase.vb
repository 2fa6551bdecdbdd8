Namespace Abstracts

    <Serializable()> Public Class AccountSuperBase
        Inherits BaseAbstract

        Public Enum EnumTradingContextType
            AccountGroup
            Practice
        End Enum

    End Class

End Namespace
