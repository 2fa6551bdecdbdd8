Imports System.ServiceModel

Namespace Interfaces

    ''' <summary>
    ''' The Linx account service. It has no operation, so the host does not serve it (LinxUtility
    ''' picks only contracts with operations).
    ''' </summary>
    <ServiceContract()>
    Public Interface LinxAccount
    End Interface

End Namespace
