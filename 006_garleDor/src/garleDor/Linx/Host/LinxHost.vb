' Finds service classes in the running assembly, hosts each one in its own WCF ServiceHost built
' from one ServiceHostConfiguration, and relays order events to subscribed clients. StartServices
' stops any earlier hosts, builds one host per created service object through the two
' AddServiceHost overloads, and then opens them; StopServices disconnects and closes them and
' empties the list. Clients call SubscribeToEvents to store their callback channel under their
' session id. The Send_ methods make this class a callback itself and pass each event on to a
' snapshot of those channels. _listeners is guarded by a lock, but _serviceHosts has none.
Imports System.Reflection

Namespace garleDor.Linx.Host
    ''' <summary>
    ''' As a callback implementation, calls into this class may run at the same time and are not
    ''' marshalled to a synchronization context.
    ''' </summary>
    <ServiceModel.CallbackBehavior(ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Public Class LinxHost
        Implements garleDor.Interfaces.LinxServerClientRegistrationInterface
        Implements garleDor.Interfaces.LinxClientCallBack
        ''' <summary>
        ''' Created lazily by the Configuration property; StartServices without arguments uses it.
        ''' </summary>
        Private _configuration As garleDor.Linx.API.Configuration.ServiceHostConfiguration
        ''' <summary>
        ''' Holds one host per created service object; AddServiceHost fills it and only StopServices
        ''' empties it.
        ''' </summary>
        Private _serviceHosts As New List(Of ServiceModel.ServiceHost)
        ''' <summary>
        ''' Keyed by WCF session id, so each session holds at most one callback channel. Entries are
        ''' removed by UnSubscribeToEvents or when the session channel closes or faults.
        ''' </summary>
        Private _listeners As New Dictionary(Of String, garleDor.Interfaces.LinxClientCallBack)

        Public ReadOnly Property Configuration() As garleDor.Linx.API.Configuration.ServiceHostConfiguration
            Get
                ' Created with default settings on first read, so callers can adjust it before
                ' calling StartServices.
                If _configuration Is Nothing Then _configuration = New garleDor.Linx.API.Configuration.ServiceHostConfiguration()
                Return _configuration
            End Get
        End Property
#Region "Methods"

        Public Sub StartServices()
            Me.StartServices(Me.Configuration)
        End Sub

        Public Sub StartServices(ByVal c As garleDor.Linx.API.Configuration.ServiceHostConfiguration)
            ' Closing the existing hosts first keeps repeated calls from leaving earlier hosts
            ' running alongside new ones.
            Me.StopServices()
            Me.AddServiceHost(c)

            ' If one Open throws, the exception leaves this method, and the hosts opened before it
            ' stay open and listed until StopServices runs.
            For Each sh In Me._serviceHosts
                sh.Open()
            Next

            Console.WriteLine("")
            Console.WriteLine("garleDor Linx Services Started..." & DateTime.Now.ToLongTimeString)
            Console.WriteLine("Total Services Running..." & _serviceHosts.Count)

            ' Printing the addresses is best effort; any failure here is ignored because the hosts
            ' are already open.
            Try
                For Each sh In Me._serviceHosts
                    If sh.BaseAddresses.Count > 0 Then
                        Console.WriteLine("Path : " & sh.BaseAddresses.Item(0).AbsoluteUri)
                    End If
                Next
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' CreateInstance with ignoreCase True needs a public parameterless constructor and returns
        ''' Nothing for an unknown type. Constructor failures also become Nothing, so one bad class
        ''' does not stop the scan.
        ''' </summary>
        Public Shared Function LoadServiceObject(a As Assembly, FullNameSpaceClassName As String) As Object
            Try
                Return a.CreateInstance(FullNameSpaceClassName, True)
            Catch
                Return Nothing
            End Try
        End Function

        Private Sub AddServiceHost(c As garleDor.Linx.API.Configuration.ServiceHostConfiguration)
            ' Loads the assembly from the executing assembly's file path and scans every type it
            ' defines; only types accepted by IsLinxServiceObject are instantiated.
            Dim currentAssembly As Assembly = Assembly.LoadFrom(Assembly.GetExecutingAssembly.Location)
            Dim svcObject As Object = Nothing
            Dim origType = GetType(garleDor.Linx.API.Interfaces.ILinxServiceProviderBase)

            For Each tp In currentAssembly.GetTypes()
                If garleDor.Linx.Utility.LinxUtility.IsLinxServiceObject(tp) Then
                    svcObject = LoadServiceObject(currentAssembly, tp.FullName)
                    ' Types that could not be instantiated are skipped silently, so there can be
                    ' fewer hosts than matching types.
                    If svcObject IsNot Nothing Then
                        AddServiceHost(tp, svcObject, c)
                    End If
                End If
            Next

            svcObject = Nothing
            currentAssembly = Nothing
        End Sub

        Private Sub AddServiceHost(t As Type, obj As garleDor.Linx.API.Interfaces.ILinxServiceProviderBase, c As garleDor.Linx.API.Configuration.ServiceHostConfiguration)
            ' The service object is connected with the configuration before its host exists;
            ' StopServices later calls DisconnectService on this same instance.
            obj.ConnectService(c)
            Dim uriBaseAddress As New Uri(garleDor.Linx.Utility.LinxUtility.GetServiceFullAddress(c, t))
            ' Passing an instance rather than a type makes this a singleton host, which WCF
            ' accepts only with InstanceContextMode.Single, set below.
            Dim serviceHost As New ServiceModel.ServiceHost(obj, New Uri() {uriBaseAddress})
            ' WCF copies a class's ServiceBehavior attribute into Behaviors, so for the Linx
            ' service classes this finds their attribute, and its PerSession mode is overwritten
            ' below. Any behavior missing here is created and added.
            Dim svcBehaviorATR = serviceHost.Description.Behaviors.Where(Function(x) TypeOf (x) Is ServiceModel.ServiceBehaviorAttribute).FirstOrDefault()
            Dim svcBehaviorDEG = serviceHost.Description.Behaviors.Where(Function(x) TypeOf (x) Is ServiceModel.Description.ServiceDebugBehavior).FirstOrDefault()
            Dim svcBehaviorMEG = serviceHost.Description.Behaviors.Where(Function(x) TypeOf (x) Is ServiceModel.Description.ServiceMetadataBehavior).FirstOrDefault()

            If svcBehaviorATR Is Nothing Then
                svcBehaviorATR = New ServiceModel.ServiceBehaviorAttribute()
                serviceHost.Description.Behaviors.Add(svcBehaviorATR)
            End If

            If svcBehaviorDEG Is Nothing Then
                svcBehaviorDEG = New ServiceModel.Description.ServiceDebugBehavior()
                serviceHost.Description.Behaviors.Add(svcBehaviorDEG)
            End If

            If svcBehaviorMEG Is Nothing Then
                svcBehaviorMEG = New ServiceModel.Description.ServiceMetadataBehavior()
                serviceHost.Description.Behaviors.Add(svcBehaviorMEG)
            End If

            CType(svcBehaviorATR, ServiceModel.ServiceBehaviorAttribute).ConfigurationName = "ServiceBehaviorCFG"
            ' Single is required for the instance passed to the constructor; Multiple lets that
            ' one object serve concurrent calls from every session, so its state must tolerate
            ' parallel access.
            CType(svcBehaviorATR, ServiceModel.ServiceBehaviorAttribute).InstanceContextMode = ServiceModel.InstanceContextMode.Single
            CType(svcBehaviorATR, ServiceModel.ServiceBehaviorAttribute).ConcurrencyMode = ServiceModel.ConcurrencyMode.Multiple
            ' The description takes the full type name, for example
            ' garleDor.Linx.Services.LinxOrder.
            serviceHost.Description.Name = t.FullName

            ' Endpoints, one per service contract with the configured binding, are added only when
            ' configuration supplied none.
            If serviceHost.Description.Endpoints.Count = 0 Then
                For Each contract In garleDor.Linx.Utility.LinxUtility.GetServiceContracts(t)
                    ' Each contract gets a fresh binding from CreateBinding and an empty relative
                    ' address, so its endpoint sits at the base address.
                    serviceHost.AddServiceEndpoint(contract, c.CreateBinding(), "")
                Next
            End If

            ' Discovery additions are best effort: an exception from adding the behavior or the
            ' UDP endpoint is swallowed, and the host is still registered.
            If c.AllowServiceDiscovery Then
                Try
                    If Not serviceHost.Description.Behaviors.Where(Function(x) TypeOf (x) Is ServiceModel.Discovery.ServiceDiscoveryBehavior).Any() Then
                        serviceHost.Description.Behaviors.Add(New ServiceModel.Discovery.ServiceDiscoveryBehavior())
                    End If
                Catch ex As Exception
                End Try

                Try
                    If Not serviceHost.Description.Behaviors.Where(Function(x) TypeOf (x) Is ServiceModel.Discovery.UdpDiscoveryEndpoint).Any() Then
                        serviceHost.AddServiceEndpoint(New ServiceModel.Discovery.UdpDiscoveryEndpoint())
                    End If
                Catch ex As Exception
                End Try
            End If

            If serviceHost.Description.Endpoints.Any Then
                ' Only the first endpoint's binding is renamed; any other endpoints keep their
                ' binding names.
                serviceHost.Description.Endpoints(0).Binding.Name = "wsDualHttpBinding"
            End If

            CType(svcBehaviorDEG, ServiceModel.Description.ServiceDebugBehavior).IncludeExceptionDetailInFaults = c.IncludeExceptionDetailInFaults
            ' With net_tcp_binding only HTTP metadata GET can be enabled, and with
            ' net_pipe_binding only HTTPS GET; for any other binding both are off whatever the
            ' configuration says.
            CType(svcBehaviorMEG, ServiceModel.Description.ServiceMetadataBehavior).HttpGetEnabled = c.HttpGetEnabled AndAlso c.BindingType = garleDor.Linx.API.Configuration.LinxServiceConfigurationBase.EnumBindingType.net_tcp_binding
            CType(svcBehaviorMEG, ServiceModel.Description.ServiceMetadataBehavior).HttpsGetEnabled = c.HttpsGetEnabled AndAlso c.BindingType = garleDor.Linx.API.Configuration.LinxServiceConfigurationBase.EnumBindingType.net_pipe_binding

            ' For bindings other than TCP and pipe, the metadata GET URLs are cleared as well.
            If ((c.BindingType = garleDor.Linx.API.Configuration.LinxServiceConfigurationBase.EnumBindingType.net_tcp_binding) Or c.BindingType = garleDor.Linx.API.Configuration.LinxServiceConfigurationBase.EnumBindingType.net_pipe_binding) = False Then
                CType(svcBehaviorMEG, ServiceModel.Description.ServiceMetadataBehavior).HttpsGetUrl = Nothing
                CType(svcBehaviorMEG, ServiceModel.Description.ServiceMetadataBehavior).HttpGetUrl = Nothing
            End If

            ' The host is only registered here; StartServices opens it.
            _serviceHosts.Add(serviceHost)
        End Sub

        Public Sub StopServices()
            For Each sh In Me._serviceHosts
                Try
                    ' Disconnect runs before Close so the service object is released while its
                    ' host still exists. A failure in either is swallowed, so the remaining hosts
                    ' are still stopped.
                    If sh.SingletonInstance IsNot Nothing Then
                        If TypeOf (sh.SingletonInstance) Is garleDor.Linx.API.Interfaces.ILinxServiceProviderBase Then
                            CType(sh.SingletonInstance, garleDor.Linx.API.Interfaces.ILinxServiceProviderBase).DisconnectService()
                        End If
                    End If
                    sh.Close()
                Catch
                End Try
            Next
            ' Cleared even when some closes failed, so IsRunning reports False afterwards.
            _serviceHosts.Clear()
        End Sub

        Public Function IsRunning() As Boolean
            If _serviceHosts.Count > 0 Then
                ' True while any host is opening or open; a faulted or closed host does not count.
                Return _serviceHosts.Any(Function(s) s.State = ServiceModel.CommunicationState.Opened Or s.State = ServiceModel.CommunicationState.Opening)
            Else
                Return False
            End If
        End Function

        Public Function SubscribeToEvents() As Response.GenericResponse(Of Boolean) Implements garleDor.Interfaces.LinxServerClientRegistrationInterface.SubscribeToEvents
            Dim result As New Response.GenericResponse(Of Boolean)
            Try
                SyncLock _listeners
                ' Must run inside a WCF operation. On a binding without sessions SessionId is
                ' Nothing, the dictionary throws, and the exception is returned as an error from
                ' the catch.
                If _listeners.ContainsKey(ServiceModel.OperationContext.Current.SessionId) Then
                    result.Data = False
                    result.AddError(New Exception("Channel already connected."))
                Else
                    result.Data = True
                    Dim client As garleDor.Interfaces.LinxClientCallBack = ServiceModel.OperationContext.Current.GetCallbackChannel(Of garleDor.Interfaces.LinxClientCallBack)()
                    _listeners.Add(ServiceModel.OperationContext.Current.SessionId, client)
                    ' The id is copied to a local so that the Closed and Faulted handlers, which
                    ' run after this call's context is gone, remove the right entry.
                    Dim sessionId As String = ServiceModel.OperationContext.Current.SessionId
                    AddHandler ServiceModel.OperationContext.Current.Channel.Closed, Sub(s, a) RemoveListener(sessionId)
                    AddHandler ServiceModel.OperationContext.Current.Channel.Faulted, Sub(s, a) RemoveListener(sessionId)
                End If
                End SyncLock
            Catch ex As Exception
                result.AddError(ex)
            End Try
            Return result
        End Function

        Public Function UnSubscribeToEvents() As Response.GenericResponse(Of Boolean) Implements garleDor.Interfaces.LinxServerClientRegistrationInterface.UnSubscribeToEvents
            Dim result As New Response.GenericResponse(Of Boolean)
            Try
                SyncLock _listeners
                If _listeners.ContainsKey(ServiceModel.OperationContext.Current.SessionId) Then
                    result.Data = True
                    ' The Closed and Faulted handlers stay attached; when they fire later,
                    ' RemoveListener finds no entry and does nothing.
                    _listeners.Remove(ServiceModel.OperationContext.Current.SessionId)
                Else
                    result.Data = False
                    result.AddError(New Exception("Channel doesn't exist."))
                End If
                End SyncLock
            Catch ex As Exception
                result.AddError(ex)
            End Try
            Return result
        End Function

        Public Function HasEventListeners() As Boolean
            Return GetListeners().Any()
        End Function

        Private Function GetListeners() As KeyValuePair(Of String, garleDor.Interfaces.LinxClientCallBack)()
            SyncLock _listeners
                ' Returns a copy taken under the lock, so broadcasts enumerate without holding it,
                ' and a listener removed during a broadcast does not disturb the loop.
                Return _listeners.ToArray()
            End SyncLock
        End Function

        Private Sub RemoveListener(sessionId As String)
            SyncLock _listeners
                ' Remove on a missing key just returns False, so removing the same session more
                ' than once is harmless.
                _listeners.Remove(sessionId)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Broadcasts to every listener. A client that throws is skipped but stays registered
        ''' until its session closes or faults.
        ''' </summary>
        Public Sub Send_OrderCancelledEvent(e As Response.GenericResponse(Of Abstracts.OrderList)) Implements garleDor.Interfaces.LinxClientCallBack.Send_OrderCancelledEvent
            For Each client In GetListeners()
                Try
                    client.Value.Send_OrderCancelledEvent(e)
                Catch ex As Exception
                End Try
            Next
        End Sub

        Public Sub Send_OrderPlacedEvent(e As Response.GenericResponse(Of Abstracts.OrderList)) Implements garleDor.Interfaces.LinxClientCallBack.Send_OrderPlacedEvent
            ' Same pattern as the cancelled event: a snapshot of listeners, a try per client, and
            ' errors dropped.
            For Each client In GetListeners()
                Try
                    client.Value.Send_OrderPlacedEvent(e)
                Catch ex As Exception
                End Try
            Next
        End Sub

        Public Sub Send_OrderRejectedEvent(e As Response.GenericResponse(Of Abstracts.OrderList)) Implements garleDor.Interfaces.LinxClientCallBack.Send_OrderRejectedEvent
            ' Same pattern again: one failing client does not keep the event from the others.
            For Each client In GetListeners()
                Try
                    client.Value.Send_OrderRejectedEvent(e)
                Catch ex As Exception
                End Try
            Next
        End Sub
#End Region
    End Class

End Namespace
