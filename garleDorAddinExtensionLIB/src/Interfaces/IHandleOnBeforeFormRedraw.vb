Namespace Interfaces

    ''' <summary>
    ''' An object told before its data form redraws.
    ''' </summary>
    Public Interface IHandleOnBeforeFormRedraw

        Sub OnBeforeFormRedraw()
    End Interface

End Namespace
