Namespace Linx.API.Interfaces

    ''' <summary>
    ''' An object the Linx host serves: it is connected to the running program before its host
    ''' opens and disconnected before it closes.
    ''' </summary>
    Public Interface ILinxServiceProviderBase
        Sub ConnectService(c As Configuration.ServiceHostConfiguration)
        Sub DisconnectService()
    End Interface

End Namespace
