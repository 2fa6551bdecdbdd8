Namespace Enums

    ''' <summary>The unit an offset or an amount is given in (MarketMath.GetOffsetPrice).</summary>
    Public Enum EnumAmountUnit
        Value
        Percentage
        Basis_Points
        Tick
        Price = Value
        Amount = Value
        Monetary_Value = Value
        Point = Value
        Units = Value
        Percent = Percentage
        Percent_Size = Percentage
    End Enum

End Namespace
