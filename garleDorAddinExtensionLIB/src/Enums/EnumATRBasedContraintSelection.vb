Namespace Enums

    Public Enum EnumATRBasedContraintSelection
        Average_True_Range
        Absolute_Size
        Use_ATR
        Use_Static_Value
        Fixed
    End Enum

End Namespace
