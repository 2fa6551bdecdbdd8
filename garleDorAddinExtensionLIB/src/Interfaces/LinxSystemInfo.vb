Imports System.ServiceModel

Namespace Interfaces

    ''' <summary>The Linx system-info service: ping and the program's add-in paths.</summary>
    <ServiceContract()>
    Public Interface LinxSystemInfo
        <OperationContract()> Function Ping() As Response.BasicResponse
        <OperationContract()> Function GetAddinDllPaths() As Response.GenericResponse(Of List(Of String))
    End Interface

End Namespace
