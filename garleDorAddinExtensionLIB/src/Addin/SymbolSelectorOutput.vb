Namespace Addin

    ''' <summary>
    ''' The answer of a symbol selector: the symbols it chose.
    ''' </summary>
    <Serializable()> Public Class SymbolSelectorOutput : Inherits OutputBase

        Public Property Data As New List(Of String)

    End Class

End Namespace
