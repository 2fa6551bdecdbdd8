Namespace Interfaces

    ''' <summary>
    ''' The messaging services the running program offers add-ins; 008's MessagingApplication implements it.
    ''' </summary>
    Public Interface IAddInMessagingInterface

        Function SendReport(e As Arguments.DataReportArgument) As Response.BasicResponse
    End Interface

End Namespace
