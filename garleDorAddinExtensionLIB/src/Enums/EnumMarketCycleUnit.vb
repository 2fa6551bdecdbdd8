Namespace Enums

    Public Enum EnumMarketCycleUnit
        Minute
    End Enum

End Namespace
