Namespace Addin

    ''' <summary>
    ''' What the editor of an add-in input works in: the data form hands a new context to its
    ''' listeners, which fill it by reference with the market condition being edited (Current).
    ''' </summary>
    Public Class AddinEditorContext

        Public Property Current As Abstracts.MarketCondition

    End Class

End Namespace
