Namespace Interfaces

    ''' <summary>
    ''' An add-in loaded from a file that reloads when the file changes; the host keeps the watcher and the loaded state on it.
    ''' </summary>
    Public Interface IAddinFromFileWithUpdate

        Property FileWatcher As Object
        Property LoadedAddinState As Object
    End Interface

End Namespace
