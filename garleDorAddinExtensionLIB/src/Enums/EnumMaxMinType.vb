Namespace Enums

    ''' <summary>Whether a selection takes the highest or the lowest value.</summary>
    Public Enum EnumMaxMinType
        Max
        Min
    End Enum

End Namespace
