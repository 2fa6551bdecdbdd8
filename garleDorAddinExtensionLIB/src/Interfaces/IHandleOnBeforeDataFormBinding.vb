Namespace Interfaces

    ''' <summary>
    ''' An object told before the data form binds it.
    ''' </summary>
    Public Interface IHandleOnBeforeDataFormBinding

        Sub OnBeforeDataFormBinding()
    End Interface

End Namespace
