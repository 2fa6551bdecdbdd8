Imports System.ServiceModel

Namespace Interfaces

    ''' <summary>
    ''' The Linx order service. It names no operation yet (no caller uses one), so the host serves
    ''' it once it has one.
    ''' </summary>
    <ServiceContract()>
    Public Interface LinxOrder
    End Interface

End Namespace
