Namespace Interfaces

    ''' <summary>
    ''' The user-interface services the running program offers add-ins; 008's UIApplication implements it.
    ''' </summary>
    Public Interface IAddInUIInterface

        Sub NavigateInternalBrowser(e As Uri)
    End Interface

End Namespace
