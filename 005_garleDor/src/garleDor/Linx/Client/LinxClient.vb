Imports System.ServiceModel
Imports System.Reflection
Imports garleDor.Linx.API.Configuration
Imports garleDor.Linx.Services
Imports garleDor.Linx.Utility
Imports garleDor.Response
Imports garleDor.Interfaces
Imports System.Timers

Namespace garleDor.Linx.Client
    ''' <summary>
    ''' ComVisible with an AutoDual class interface exposes this class and its public members to COM
    ''' clients.
    ''' </summary>
    <Runtime.InteropServices.ComVisible(True),
     Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Public Class LinxClient
#Region " Z: Events "
        Public Event OnOrderCancelledEvent(e As GenericResponse(Of Abstracts.OrderList))
        Public Event OnOrderPlacedEvent(e As GenericResponse(Of Abstracts.OrderList))
        Public Event OnOrderRejectedEvent(e As GenericResponse(Of Abstracts.OrderList))
        Public Event OnHeartbeat(sender As Object, e As ElapsedEventArgs)
#End Region

#Region " Z: Heartbeat "
        ''' <summary>
        ''' The timer is created lazily by HeartBeat and wired through WithEvents. Nothing in this
        ''' class sets its interval or starts it, so callers must do that through the HeartBeat
        ''' property.
        ''' </summary>
        Private WithEvents _heartBeat As Timers.Timer

        Public ReadOnly Property HeartBeat As Timers.Timer
            Get
                If _heartBeat Is Nothing Then
                    _heartBeat = New Timers.Timer
                End If
                Return _heartBeat
            End Get
        End Property

        Private Sub _heartBeat_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _heartBeat.Elapsed
            ' Any exception thrown by an OnHeartbeat subscriber is swallowed here, so one failing
            ' handler does not escape the timer's Elapsed callback.
            Try
                RaiseEvent OnHeartbeat(sender, e)
            Catch
            End Try
        End Sub
#End Region

#Region " Z:  Configuration "
        Private _cfg As LinxServiceClientConfiguration

        Public ReadOnly Property Configuration As LinxServiceClientConfiguration
            Get
                ' The same lazily created configuration supplies the address and binding each time
                ' _CreateChanelFor builds a channel. Changes made later only affect proxies
                ' created after the change.
                If _cfg Is Nothing Then _cfg = New LinxServiceClientConfiguration
                Return _cfg
            End Get
        End Property
#End Region

#Region " Z: Exposed Properties "
        Private _services As ServicesHelper

        Public ReadOnly Property Services As ServicesHelper
            Get
                ' The helper receives this client instance.
                If _services Is Nothing Then _services = New ServicesHelper(Me)
                Return _services
            End Get
        End Property

        Private _lm As LinxMonitor
        ''' <summary>
        ''' Every proxy property follows the same pattern. _CanWorkWithChannel returns True when the
        ''' cached proxy is Nothing or faulted, and a faulted proxy is aborted first. In that case a
        ''' new channel is created and cached; otherwise the cached proxy is returned. Monitor is
        ''' the only one built as a duplex channel.
        ''' </summary>
        Public ReadOnly Property Monitor() As LinxMonitor
            Get
                If _CanWorkWithChannel(_lm) Then
                    _lm = _CreateChanelFor(Of LinxMonitor)(GetType(LinxMonitor))
                End If
                Return _lm
            End Get
        End Property

        Private _ls As LinxSystemInfo
        Public ReadOnly Property SystemInfo() As LinxSystemInfo
            Get
                If _CanWorkWithChannel(_ls) Then
                    _ls = _CreateChanelFor(Of LinxSystemInfo)(GetType(LinxSystemInfo))
                End If
                Return _ls
            End Get
        End Property


        Private _lmsg As LinxMessaging
        Public ReadOnly Property Messaging() As LinxMessaging
            Get
                If _CanWorkWithChannel(_lmsg) Then
                    _lmsg = _CreateChanelFor(Of LinxMessaging)(GetType(LinxMessaging))
                End If
                Return _lmsg
            End Get
        End Property


        Private _lo As LinxOrder
        Public ReadOnly Property Order() As LinxOrder
            Get
                If _CanWorkWithChannel(_lo) Then
                    _lo = _CreateChanelFor(Of LinxOrder)(GetType(LinxOrder))
                End If
                Return _lo
            End Get
        End Property


        Private _lr As LinxRobot
        Public ReadOnly Property Robot() As LinxRobot
            Get
                If _CanWorkWithChannel(_lr) Then
                    _lr = _CreateChanelFor(Of LinxRobot)(GetType(LinxRobot))
                End If
                Return _lr
            End Get
        End Property

        Private _ld As LinxData
        Public ReadOnly Property Data As LinxData
            Get
                If _CanWorkWithChannel(_ld) Then
                    _ld = _CreateChanelFor(Of LinxData)(GetType(LinxData))
                End If
                Return _ld
            End Get
        End Property

        Private _la As LinxAccount
        Public ReadOnly Property Account As LinxAccount
            Get
                If _CanWorkWithChannel(_la) Then
                    _la = _CreateChanelFor(Of LinxAccount)(GetType(LinxAccount))
                End If
                Return _la
            End Get
        End Property
#End Region

#Region " Z: _GetCallbackHandler() "
        Private WithEvents _GetCallbackHandlerInstanceContext As InstanceContext
        Private WithEvents _CallbackHandler As CallbackHandler

        Public Function GetCallbackHandler() As InstanceContext
            ' One CallbackHandler is created and wrapped in an InstanceContext on first use. Every
            ' duplex channel then shares that context, so all service callbacks reach the single
            ' handler whose events the My_ methods forward.
            If _GetCallbackHandlerInstanceContext Is Nothing Then
                _CallbackHandler = New CallbackHandler
                _GetCallbackHandlerInstanceContext = New InstanceContext(_CallbackHandler)
            End If
            Return _GetCallbackHandlerInstanceContext
        End Function
#End Region

#Region " Z:  _CreateChanelFor() "
        ''' <summary>
        ''' The endpoint address is built from the configuration and the contract type. Types
        ''' accepted by _CanCallBackChannel get a DuplexChannelFactory bound to the shared callback
        ''' context, and all others get a plain ChannelFactory. Each call makes a new factory, which
        ''' serves only the one channel it returns.
        ''' </summary>
        Private Function _CreateChanelFor(Of manager)(t As Type) As Object
            Dim strMethod As String = LinxUtility.GetServiceFullAddress(Configuration, t)

            If _CanCallBackChannel(t) Then
                Dim channelBinding As ServiceModel.Channels.Binding = Configuration.CreateBinding
                Dim factory = New DuplexChannelFactory(Of manager)(
                    GetCallbackHandler,
                    channelBinding,
                    New EndpointAddress(strMethod)
                )
                Dim channel As Object = factory.CreateChannel()
                ' Aborting the factory when its channel closes ties the factory's lifetime to that
                ' single channel.
                AddHandler DirectCast(channel, ICommunicationObject).Closed, Sub() factory.Abort()
                Return channel
            Else
                Dim channelBinding As ServiceModel.Channels.Binding = Configuration.CreateBinding
                Dim factory = New ChannelFactory(Of manager)(
                    channelBinding,
                    New EndpointAddress(strMethod)
                )
                Dim channel As Object = factory.CreateChannel()
                ' Same lifetime rule as the duplex branch: the one-use factory is aborted once its
                ' channel closes.
                AddHandler DirectCast(channel, ICommunicationObject).Closed, Sub() factory.Abort()
                Return channel
            End If

        End Function

        ''' <summary>
        ''' Returns True when the caller should replace the proxy: the proxy is Nothing, its state
        ''' is Faulted, or reading the state throws. In the last two cases the proxy is aborted
        ''' first. The outer Catch still yields True if Abort itself throws.
        ''' </summary>
        Private Function _CanWorkWithChannel(t As IClientChannel) As Boolean
            Try
                If t Is Nothing Then Return True
                Try
                    If t.State = ServiceModel.CommunicationState.Faulted Then
                        t.Abort()
                        Return True
                    End If
                Catch
                    t.Abort()
                    Return True
                End Try
            Catch
                Return True
            End Try
            Return False
        End Function

        Private Function _CanCallBackChannel(t As Type) As Boolean
            ' Types are compared by full name, so GetType(LinxMonitor) gives True and
            ' GetType(LinxOrder) gives False.
            Return t.FullName = GetType(LinxMonitor).FullName
        End Function


#End Region

#Region " Z:  Event Handlers "
        ''' <summary>
        ''' These handlers fire only after GetCallbackHandler has created _CallbackHandler. Each one
        ''' passes the callback payload on to this client's own event.
        ''' </summary>
        Private Sub My_OnOrderCancelledEvent(e As GenericResponse(Of Abstracts.OrderList)) Handles _CallbackHandler.OnOrderCancelledEvent
            RaiseEvent OnOrderCancelledEvent(e)
        End Sub

        Private Sub My_OnOrderPlacedEvent(e As GenericResponse(Of Abstracts.OrderList)) Handles _CallbackHandler.OnOrderPlacedEvent
            RaiseEvent OnOrderPlacedEvent(e)
        End Sub

        Private Sub My_OnOrderRejectedEvent(e As GenericResponse(Of Abstracts.OrderList)) Handles _CallbackHandler.OnOrderRejectedEvent
            RaiseEvent OnOrderRejectedEvent(e)
        End Sub
#End Region

#Region " Z:  _LoadAddinsIntoMemory() "
        ''' <summary>
        ''' The add-in DLL paths come from the SystemInfo service, and each is loaded with
        ''' Assembly.LoadFrom. A path that fails adds an error naming that path, and loading
        ''' continues with the next one. A failure while fetching or walking the list adds that
        ''' exception and stops the loop.
        ''' </summary>
        Public Function LoadAddinsIntoMemory() As GenericResponse(Of Boolean)
            Dim response As New GenericResponse(Of Boolean)
            Try
                Dim paths = SystemInfo.GetAddinDllPaths
                For Each path In paths.Data
                    Try
                        Assembly.LoadFrom(path)
                    Catch ex As Exception
                        response.AddError(New Exception("AddinPath : " & path & " - ERROR " & ex.Message))
                    End Try
                Next

            Catch ex As Exception
                response.AddError(ex)
            End Try
            ' The response is returned in every case; callers tell success from failure by the
            ' errors it collected.
            Return response
        End Function
#End Region


    End Class
End Namespace
