Namespace Interfaces

    ''' <summary>
    ''' An object told when a property extension is mapped onto or removed from one of its properties.
    ''' </summary>
    Public Interface IHandlePropertyExtensionMapRequestNotification

        Sub OnPropertyExtensionAdd(p As Data.PropertyInfoShell)
        Sub OnPropertyExtensionRemove(p As Data.PropertyInfoShell)
    End Interface

End Namespace
