Imports System.ServiceModel

Namespace Interfaces

    ''' <summary>The Linx monitor service: event subscription, with the order events sent back on LinxClientCallBack.</summary>
    <ServiceContract(CallbackContract:=GetType(LinxClientCallBack))>
    Public Interface LinxMonitor
        Inherits LinxServerClientRegistrationInterface
    End Interface

End Namespace
