Namespace Addin

    ''' <summary>
    ''' The input of a SymbolSelectorBase add-in; the host narrows the selected symbols with the final
    ''' filter before it uses them.
    ''' </summary>
    <Serializable()> Public Class SymbolSelectorInput : Inherits InputBase

        Public Enum EnumFinalSymbolSelectionFilterType
            No_Filter = 0
            First
            Last
            Random
            SelectorCurrentSymbol
        End Enum

        Public Property FinalSymbolSelectionFilter As EnumFinalSymbolSelectionFilterType

        ''' <summary>Applies the final filter to a list of symbols.</summary>
        Public Function ApplyFinalFilter(Symbols As List(Of String)) As List(Of String)
            If Symbols Is Nothing OrElse Symbols.Count = 0 Then Return New List(Of String)
            Select Case FinalSymbolSelectionFilter
                Case EnumFinalSymbolSelectionFilterType.First
                    Return New List(Of String) From {Symbols.First}
                Case EnumFinalSymbolSelectionFilterType.Last
                    Return New List(Of String) From {Symbols.Last}
                Case EnumFinalSymbolSelectionFilterType.Random
                    Return New List(Of String) From {Symbols(New Random().Next(Symbols.Count))}
                Case EnumFinalSymbolSelectionFilterType.SelectorCurrentSymbol
                    Return Symbols.Where(Function(s) String.Equals(s, Symbol, StringComparison.OrdinalIgnoreCase)).ToList
                Case Else
                    Return Symbols
            End Select
        End Function

    End Class

End Namespace
