Namespace Addin

    ''' <summary>
    ''' The input of a SymbolSelectorBase add-in; the host narrows the selected symbols with Filter
    ''' before it uses them.
    ''' </summary>
    <Serializable()> Public Class SymbolSelectorInput : Inherits InputBase

        Public Enum EnumFinalSymbolSelectionFilterType
            No_Filter = 0
            First
            Last
            Random
            SelectorCurrentSymbol
        End Enum

        ''' <summary>How the host narrows the selected symbols to the one the order takes.</summary>
        Public Property Filter As EnumFinalSymbolSelectionFilterType

    End Class

End Namespace
