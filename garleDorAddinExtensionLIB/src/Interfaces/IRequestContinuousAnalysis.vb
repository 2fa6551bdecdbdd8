Namespace Interfaces

    ''' <summary>
    ''' An add-in that keeps analysing a live feed: the host calls ProcessTask with the inputs registered for it and reads its State.
    ''' </summary>
    Public Interface IRequestContinuousAnalysis(Of TIn, TState)

        ReadOnly Property State As TState
        Sub ProcessTask(Input As Concurrent.ConcurrentDictionary(Of String, Addin.InputBase))
    End Interface

End Namespace
