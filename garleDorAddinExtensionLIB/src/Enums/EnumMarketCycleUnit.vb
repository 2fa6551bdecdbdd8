Namespace Enums

    ''' <summary>The time unit a rate (change per unit of time) is expressed in.</summary>
    Public Enum EnumMarketCycleUnit
        Minute
    End Enum

End Namespace
