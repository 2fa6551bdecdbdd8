Namespace Enums

    ''' <summary>EnumAmountUnit (same values) and the units measured in average true ranges.</summary>
    Public Enum EnumAmountUnitAdvanced
        Value = EnumAmountUnit.Value
        Percentage = EnumAmountUnit.Percentage
        Basis_Points = EnumAmountUnit.Basis_Points
        Tick = EnumAmountUnit.Tick
        ATR
        AverageTrueRange_Dollar
    End Enum

End Namespace
