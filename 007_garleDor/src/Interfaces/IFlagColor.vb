' Two contracts for signal inputs: one exposes only a flag color, the other adds inversion,
' normalization and a buy/sell inclusion filter.
Namespace Interfaces

#Region "IFlagColor"

    Public Interface IFlagColor
        Property Flag_Color As System.Windows.Media.Color
    End Interface

#End Region '' IFlagColor

#Region "ISignalOptions"

    Public Interface ISignalOptions
        Property Invert_Signals As Boolean
        Property Normalize_Signal As Boolean
        Property Include As Addin.SignalOutputItem.BuySellInclusionFilter
        ''' <summary>
        ''' Matches IFlagColor.Flag_Color, so one property can implement both interfaces.
        ''' </summary>
        Property Flag_Color As System.Windows.Media.Color
    End Interface

#End Region '' ISignalOptions

End Namespace
