Namespace Enums

    Public Enum EnumMathAverageType
        Sma
        EMA
        Median
        Simple = Sma
    End Enum

End Namespace
