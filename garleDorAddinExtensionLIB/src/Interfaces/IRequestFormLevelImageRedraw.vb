Namespace Interfaces

    ''' <summary>
    ''' An object that asks the data form to redraw its image.
    ''' </summary>
    Public Interface IRequestFormLevelImageRedraw

        Event OnRequestFormLevelImageRedraw(sender As Object)
    End Interface

End Namespace
