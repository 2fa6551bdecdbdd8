Namespace Interfaces

    ''' <summary>
    ''' An object that asks the data form to redraw.
    ''' </summary>
    Public Interface IRequestFormRedraw

        Event OnRequestFormRedraw(obj As Object)
    End Interface

End Namespace
