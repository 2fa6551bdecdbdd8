Namespace Enums

    ''' <summary>How values are averaged: simple mean, exponential, or median.</summary>
    Public Enum EnumMathAverageType
        Sma
        EMA
        Median
        Simple = Sma
    End Enum

End Namespace
