Namespace Interfaces

    ''' <summary>
    ''' A view that takes part in a saved workspace layout: it writes its state into the layout and
    ''' reads it back.
    ''' </summary>
    Public Interface ILayout
        Sub LoadLayout(e As XElement)
        Sub SaveLayout(e As XElement)
    End Interface

End Namespace
