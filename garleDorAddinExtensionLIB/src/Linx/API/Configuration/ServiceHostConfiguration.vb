Namespace Linx.API.Configuration

    ''' <summary>
    ''' The Linx host's configuration. Master is the running program (008's MasterApplication),
    ''' handed to every service through ConnectService.
    ''' </summary>
    Public Class ServiceHostConfiguration
        Inherits LinxServiceConfigurationBase

        Public Property Master As Object
        Public Property AllowServiceDiscovery As Boolean
        Public Property IncludeExceptionDetailInFaults As Boolean

    End Class

End Namespace
