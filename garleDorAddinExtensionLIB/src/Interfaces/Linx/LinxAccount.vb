Imports System.ServiceModel

Namespace Interfaces

    ''' <summary>
    ''' The Linx account service. It names no operation yet (no caller uses one), so the host serves
    ''' it once it has one.
    ''' </summary>
    <ServiceContract()>
    Public Interface LinxAccount
    End Interface

End Namespace
