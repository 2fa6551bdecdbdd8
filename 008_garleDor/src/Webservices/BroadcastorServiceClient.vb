Imports System.ServiceModel

Namespace Webservices
    ''' <summary>
    ''' The duplex client of the vendor's broadcast service (IBroadcastorService): calls go out
    ''' over the channel, server events come back to the callback instance it was made with.
    ''' </summary>
    Public Class BroadcastorServiceClient
        Inherits DuplexClientBase(Of IBroadcastorService)
        Implements IBroadcastorService

        Public Sub New(ByVal callbackInstance As InstanceContext, ByVal binding As Channels.Binding, ByVal remoteAddress As EndpointAddress)
            MyBase.New(callbackInstance, binding, remoteAddress)
        End Sub

        Public Sub RegisterClient(ByVal clientName As String) Implements IBroadcastorService.RegisterClient
            MyBase.Channel.RegisterClient(clientName)
        End Sub

        Public Sub UnRegisterClient(ByVal clientName As String) Implements IBroadcastorService.UnRegisterClient
            MyBase.Channel.UnRegisterClient(clientName)
        End Sub

        Public Sub NotifyServer(ByVal eventData As EventDataType) Implements IBroadcastorService.NotifyServer
            MyBase.Channel.NotifyServer(eventData)
        End Sub
    End Class
End Namespace
