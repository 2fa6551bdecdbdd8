Namespace Interfaces

    ''' <summary>
    ''' An object that listens to the controls the data form makes for it.
    ''' </summary>
    Public Interface IHandleDataFormControlEvents

        Sub AddDataFormEventHandler(c As Object)
        Sub RemoveDataFormEventHandler(c As Object)
    End Interface

End Namespace
