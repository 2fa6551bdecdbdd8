Namespace Enums

    ''' <summary>Whether a size limit is measured in average true ranges or given as a fixed (absolute) value.</summary>
    Public Enum EnumATRBasedContraintSelection
        Average_True_Range
        Absolute_Size
        Use_ATR = Average_True_Range
        Use_Static_Value = Absolute_Size
        Fixed = Absolute_Size
    End Enum

End Namespace
