Imports System.ServiceModel

Namespace Interfaces

    ''' <summary>The Linx messaging service: reports sent through the program's messaging.</summary>
    <ServiceContract()>
    Public Interface LinxMessaging
        <OperationContract()> Function SendReport(e As Arguments.DataReportArgument) As Response.BasicResponse
    End Interface

End Namespace
