Namespace Linx.API.Configuration

    ''' <summary>The configuration a Linx client connects with: the host's address and binding.</summary>
    <Serializable()>
    Public Class LinxServiceClientConfiguration
        Inherits LinxServiceConfigurationBase

    End Class

End Namespace
