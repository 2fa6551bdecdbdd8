Imports System.ServiceModel

Namespace Interfaces

    ''' <summary>
    ''' The Linx order service. It has no operation, so the host does not serve it (LinxUtility
    ''' picks only contracts with operations).
    ''' </summary>
    <ServiceContract()>
    Public Interface LinxOrder
    End Interface

End Namespace
