Namespace Addin

    ''' <summary>
    ''' The base of a symbol selector: GetData(SymbolSelectorInput-derived) answers with symbols
    ''' (SymbolSelectorOutput). It may offer its own control for the selector dialog and says whether
    ''' the dialog's final filter and symbol avoidance apply to it.
    ''' </summary>
    <Serializable()> Public MustInherit Class SymbolSelectorBase : Inherits AddinBase

        Public Property SupportsFinalFilter As Boolean = True
        Public Property SupportsSymbolAvoidance As Boolean = True

        ''' <summary>The selector's own input control; Nothing lets the dialog show the input's data form.</summary>
        Public Overridable Function GetSymbolSelectorUserControl() As SymbolSelectorUserControl
            Return Nothing
        End Function

    End Class

End Namespace
