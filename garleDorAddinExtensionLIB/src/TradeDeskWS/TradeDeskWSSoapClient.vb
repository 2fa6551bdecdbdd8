Namespace TradeDeskWS
    
    ''' <summary>
    ''' Client for the TradeDeskWSSoap contract. Each operation is offered three ways: a blocking
    ''' call, a Begin/End pair for callbacks, and an XxxAsync method that reports through an
    ''' XxxCompleted event. Once the underlying channel faults, later calls on the same instance
    ''' fail, so a new client is needed.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class TradeDeskWSSoapClient
        Inherits System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap)
        Implements garleDor.TradeDeskWS.TradeDeskWSSoap
        
        ''' <summary>
        ''' Each operation has one begin, end and completed delegate. XxxAsync fills them on first
        ''' use, and every later asynchronous call on this instance reuses them.
        ''' </summary>
        Private onBeginNotifyUserAliveDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate for NotifyUserAliveAsync, bound to OnEndNotifyUserAlive. It runs on the
        ''' thread that completes the channel call, not on the caller's context. Only the completed
        ''' callback in the next field is posted back to the captured context.
        ''' </summary>
        Private onEndNotifyUserAliveDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback for NotifyUserAliveAsync. InvokeAsync hands it an
        ''' InvokeAsyncCompletedEventArgs as its Object state, which is why
        ''' OnNotifyUserAliveCompleted starts with a cast to that type.
        ''' </summary>
        Private onNotifyUserAliveCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Start delegate for LogOutAsync. It receives the one-element array holding the String and
        ''' forwards it to the String overload of BeginLogOut.
        ''' </summary>
        Private onBeginLogOutDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate for LogOutAsync. OnEndLogOut unwraps LogOutResponse to its Boolean and
        ''' boxes it as the single result.
        ''' </summary>
        Private onEndLogOutDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback for LogOutAsync. It raises LogOutCompleted only when at least one
        ''' handler is attached.
        ''' </summary>
        Private onLogOutCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Start delegate for GetCurrentVerionAsync. Because that operation has no inputs, the
        ''' array it is called with is Nothing.
        ''' </summary>
        Private onBeginGetCurrentVerionDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate for GetCurrentVerionAsync. The String reply becomes element 0 of the
        ''' results the completed event receives.
        ''' </summary>
        Private onEndGetCurrentVerionDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback that turns the base-class arguments into
        ''' GetCurrentVerionCompletedEventArgs.
        ''' </summary>
        Private onGetCurrentVerionCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Start delegate for GetCurrentVersionWPFAsync. Like the GetCurrentVerion one, it is
        ''' invoked with a Nothing input array.
        ''' </summary>
        Private onBeginGetCurrentVersionWPFDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate that boxes the version string from EndGetCurrentVersionWPF into a
        ''' one-element array.
        ''' </summary>
        Private onEndGetCurrentVersionWPFDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback that raises GetCurrentVersionWPFCompleted on the captured context.
        ''' </summary>
        Private onGetCurrentVersionWPFCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Start delegate for GetInstallInstructionsWPFAsync. It receives no input values and
        ''' builds an empty request through BeginGetInstallInstructionsWPF.
        ''' </summary>
        Private onBeginGetInstallInstructionsWPFDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate that boxes the instructions string returned by the service.
        ''' </summary>
        Private onEndGetInstallInstructionsWPFDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback that raises GetInstallInstructionsWPFCompleted.
        ''' </summary>
        Private onGetInstallInstructionsWPFCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Start delegate for UserIsValidAsync. It unpacks four strings by position, so its indices
        ''' and the packing array in UserIsValidAsync are coupled.
        ''' </summary>
        Private onBeginUserIsValidDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate for UserIsValidAsync. The String result, not a Boolean, becomes element 0
        ''' of the results.
        ''' </summary>
        Private onEndUserIsValidDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback that raises UserIsValidCompleted.
        ''' </summary>
        Private onUserIsValidCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Start delegate for UserIsValidWithVersionAsync. It unpacks five strings, with Version in
        ''' the last slot.
        ''' </summary>
        Private onBeginUserIsValidWithVersionDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate that boxes the String returned by EndUserIsValidWithVersion.
        ''' </summary>
        Private onEndUserIsValidWithVersionDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback that raises UserIsValidWithVersionCompleted.
        ''' </summary>
        Private onUserIsValidWithVersionCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Start delegate for SendTextMessageAsync. It reads ToEmail from the first slot of the
        ''' input array.
        ''' </summary>
        Private onBeginSendTextMessageDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate that boxes the Boolean the service reports for SendTextMessage.
        ''' </summary>
        Private onEndSendTextMessageDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback that raises SendTextMessageCompleted.
        ''' </summary>
        Private onSendTextMessageCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Start delegate for SendBrandedMessageSimpleAsync. It reads HTMLMessagePart from the
        ''' first slot, not ToEmail.
        ''' </summary>
        Private onBeginSendBrandedMessageSimpleDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate that boxes the Boolean returned by EndSendBrandedMessageSimple.
        ''' </summary>
        Private onEndSendBrandedMessageSimpleDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback that raises SendBrandedMessageSimpleCompleted.
        ''' </summary>
        Private onSendBrandedMessageSimpleCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Start delegate for RetrieveAndSendCredentialsAsync. It reads the user name from the
        ''' one-element input array.
        ''' </summary>
        Private onBeginRetrieveAndSendCredentialsDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate that boxes the Boolean returned by EndRetrieveAndSendCredentials.
        ''' </summary>
        Private onEndRetrieveAndSendCredentialsDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback that raises RetrieveAndSendCredentialsCompleted.
        ''' </summary>
        Private onRetrieveAndSendCredentialsCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Start delegate for PostDataAsync. It reads URL and DataToPost from slots 0 and 1.
        ''' </summary>
        Private onBeginPostDataDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate that boxes the String reply from EndPostData.
        ''' </summary>
        Private onEndPostDataDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback that raises PostDataCompleted.
        ''' </summary>
        Private onPostDataCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Start delegate for PostAuthorizedDataAsync. It reads three strings, the header string
        ''' last.
        ''' </summary>
        Private onBeginPostAuthorizedDataDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).BeginOperationDelegate
        
        ''' <summary>
        ''' End delegate that boxes the String reply from EndPostAuthorizedData.
        ''' </summary>
        Private onEndPostAuthorizedDataDelegate As System.ServiceModel.ClientBase(Of garleDor.TradeDeskWS.TradeDeskWSSoap).EndOperationDelegate
        
        ''' <summary>
        ''' Completion callback that raises PostAuthorizedDataCompleted.
        ''' </summary>
        Private onPostAuthorizedDataCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Reads the client endpoint for this contract from configuration. Construction fails if
        ''' the configuration holds none, or more than one, for TradeDeskWSSoap; in that case use
        ''' the overload that takes a name.
        ''' </summary>
        Public Sub New()
            ' Constructing the client opens no connection. ClientBase opens the channel on the
            ' first operation call when Open has not been called first, so configuration and
            ' address problems may only show up then.
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' endpointConfigurationName must match the name of a client endpoint in configuration.
        ''' Binding and address both come from that entry.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            ' The base constructor looks this name up among the client endpoints for the contract.
            ' A misspelt name therefore fails at construction, not at the first call.
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The binding still comes from the named configuration entry, but remoteAddress replaces
        ''' the address configured there.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            ' The base class turns this string into an EndpointAddress. A string that is not a
            ' valid absolute URI fails here, before any call is attempted.
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Takes a ready EndpointAddress instead of a string. Anything carried on that object
        ''' beyond the URI, such as an identity, is used as given rather than rebuilt.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Nothing is read from configuration: binding and address are used exactly as given.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            ' This is the one constructor that reads no configuration entry, so it suits hosts
            ' such as add-ins where the client endpoint cannot be placed in the application's
            ' configuration file.
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Raised once for each NotifyUserAliveAsync call. Handlers should check Error and
        ''' Cancelled before using the result.
        ''' </summary>
        Public Event NotifyUserAliveCompleted As System.EventHandler(Of NotifyUserAliveCompletedEventArgs)

        ''' <summary>
        ''' Raised once for each LogOutAsync call. Its arguments wrap the one-element array from
        ''' OnEndLogOut, together with Error, Cancelled and UserState from the base class.
        ''' </summary>
        Public Event LogOutCompleted As System.EventHandler(Of LogOutCompletedEventArgs)

        ''' <summary>
        ''' Raised once for each GetCurrentVerionAsync call. It carries the version string from the
        ''' service, or the exception in Error if the call failed.
        ''' </summary>
        Public Event GetCurrentVerionCompleted As System.EventHandler(Of GetCurrentVerionCompletedEventArgs)

        ''' <summary>
        ''' Raised once for each GetCurrentVersionWPFAsync call, with the same result-or-error shape
        ''' as GetCurrentVerionCompleted.
        ''' </summary>
        Public Event GetCurrentVersionWPFCompleted As System.EventHandler(Of GetCurrentVersionWPFCompletedEventArgs)

        ''' <summary>
        ''' Raised once for each GetInstallInstructionsWPFAsync call. The instructions string is the
        ''' only result.
        ''' </summary>
        Public Event GetInstallInstructionsWPFCompleted As System.EventHandler(Of GetInstallInstructionsWPFCompletedEventArgs)

        ''' <summary>
        ''' Raised once for each UserIsValidAsync call. UserState identifies which call completed.
        ''' </summary>
        Public Event UserIsValidCompleted As System.EventHandler(Of UserIsValidCompletedEventArgs)

        ''' <summary>
        ''' Raised once for each UserIsValidWithVersionAsync call. As with UserIsValidCompleted, the
        ''' result is the service's String and must be interpreted by the handler.
        ''' </summary>
        Public Event UserIsValidWithVersionCompleted As System.EventHandler(Of UserIsValidWithVersionCompletedEventArgs)

        ''' <summary>
        ''' Raised once for each SendTextMessageAsync call, carrying the Boolean the service
        ''' returned or the failure in Error.
        ''' </summary>
        Public Event SendTextMessageCompleted As System.EventHandler(Of SendTextMessageCompletedEventArgs)

        ''' <summary>
        ''' Raised once for each SendBrandedMessageSimpleAsync call, carrying the service's Boolean.
        ''' </summary>
        Public Event SendBrandedMessageSimpleCompleted As System.EventHandler(Of SendBrandedMessageSimpleCompletedEventArgs)

        ''' <summary>
        ''' Raised once for each RetrieveAndSendCredentialsAsync call. Only the Boolean outcome
        ''' comes back; no credential data reaches the handler.
        ''' </summary>
        Public Event RetrieveAndSendCredentialsCompleted As System.EventHandler(Of RetrieveAndSendCredentialsCompletedEventArgs)

        ''' <summary>
        ''' Raised once for each PostDataAsync call, on the context captured at the time of that
        ''' call.
        ''' </summary>
        Public Event PostDataCompleted As System.EventHandler(Of PostDataCompletedEventArgs)

        ''' <summary>
        ''' Raised once for each PostAuthorizedDataAsync call. UserState tells concurrent posts
        ''' apart.
        ''' </summary>
        Public Event PostAuthorizedDataCompleted As System.EventHandler(Of PostAuthorizedDataCompletedEventArgs)

        ''' <summary>
        ''' Unlike the other operations, NotifyUserAlive passes the Long straight to the channel,
        ''' with no request or response wrapper and no Body to unwrap.
        ''' </summary>
        Public Function NotifyUserAlive(ByVal e As Long) As Boolean Implements garleDor.TradeDeskWS.TradeDeskWSSoap.NotifyUserAlive
            ' Faults and communication errors are thrown to the caller here. On the XxxAsync path
            ' the same exception arrives in the event's Error instead.
            Return MyBase.Channel.NotifyUserAlive(e)
        End Function

        ''' <summary>
        ''' Every Begin call needs a matching EndNotifyUserAlive with the returned IAsyncResult. End
        ''' waits for completion and rethrows any failure.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginNotifyUserAlive(ByVal e As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginNotifyUserAlive
            ' The Long and both callback arguments go to the channel untouched. When the call
            ' finishes, the channel invokes callback with asyncState available as the result's
            ' AsyncState.
            Return MyBase.Channel.BeginNotifyUserAlive(e, callback, asyncState)
        End Function

        ''' <summary>
        ''' EndNotifyUserAlive can be called from inside the callback passed to
        ''' BeginNotifyUserAlive, where completion is already known and End returns without
        ''' blocking.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndNotifyUserAlive(ByVal result As System.IAsyncResult) As Boolean Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndNotifyUserAlive
            ' result must be the IAsyncResult returned by BeginNotifyUserAlive on this client.
            Return MyBase.Channel.EndNotifyUserAlive(result)
        End Function

        ''' <summary>
        ''' Unboxes the Long packed by NotifyUserAliveAsync and hands it to the Begin method
        ''' unchanged.
        ''' </summary>
        Private Function OnBeginNotifyUserAlive(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Slot 0 holds the Long that NotifyUserAliveAsync boxed. For NotifyUserAliveAsync(42),
            ' inValues is {42} and the unboxing cast yields 42. A value of another type in that
            ' slot would make the cast throw.
            Dim e As Long = CType(inValues(0), Long)
            ' Going through the public Begin method means the callback path and the InvokeAsync
            ' path share one channel call. InvokeAsync calls this method before
            ' NotifyUserAliveAsync returns, on the caller's thread.
            Return Me.BeginNotifyUserAlive(e, callback, asyncState)
        End Function

        ''' <summary>
        ''' The Boolean is boxed into a one-element array, which becomes the Results read by
        ''' OnNotifyUserAliveCompleted.
        ''' </summary>
        Private Function OnEndNotifyUserAlive(ByVal result As System.IAsyncResult) As Object()
            ' This method runs on whichever thread completes the channel call. Only the completed
            ' callback is posted back to the captured context, so nothing here may touch UI
            ' objects.
            Dim retVal As Boolean = Me.EndNotifyUserAlive(result)
            ' The array holds one element because the operation has one return value and no other
            ' outputs. The event arguments receive this array as Results.
            Return New Object() {retVal}
        End Function

        ''' <summary>
        ''' InvokeAsync posts this callback through the SynchronizationContext that was current when
        ''' NotifyUserAliveAsync was called. Calls started on a WPF or Windows Forms UI thread
        ''' therefore raise the event on that UI thread, and other callers get a thread-pool thread.
        ''' </summary>
        Private Sub OnNotifyUserAliveCompleted(ByVal state As Object)
            ' With no subscriber, the completion is dropped, including any error in e.Error, so a
            ' failed asynchronous call goes unnoticed. Attach handlers before calling
            ' NotifyUserAliveAsync.
            If (Not (Me.NotifyUserAliveCompletedEvent) Is Nothing) Then
                ' state is the InvokeAsyncCompletedEventArgs that InvokeAsync built. Its Results
                ' is the array returned by OnEndNotifyUserAlive, and Error carries any exception
                ' thrown by EndNotifyUserAlive.
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' A new arguments object is built for each completion, so handlers for different
                ' calls never share one. Results, Error, Cancelled and UserState are copied from
                ' the base-class arguments as they are.
                RaiseEvent NotifyUserAliveCompleted(Me, New NotifyUserAliveCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Starts the call with no userState, so the completed event carries Nothing in UserState.
        ''' </summary>
        Public Sub NotifyUserAliveAsync(ByVal e As Long)
            ' Passing Nothing as userState is fine for a single outstanding call. With several in
            ' flight, every completion then reports the same Nothing, and the calls cannot be told
            ' apart.
            Me.NotifyUserAliveAsync(e, Nothing)
        End Sub

        ''' <summary>
        ''' Every concurrent NotifyUserAliveAsync call raises the same NotifyUserAliveCompleted
        ''' event. Pass a distinct userState to tell the completions apart, because it is returned
        ''' in the event arguments.
        ''' </summary>
        Public Sub NotifyUserAliveAsync(ByVal e As Long, ByVal userState As Object)
            ' Each delegate is created only when its field is still Nothing, then kept for later
            ' calls. The delegates capture only Me, so a second assignment from a concurrent first
            ' call binds the same methods.
            If (Me.onBeginNotifyUserAliveDelegate Is Nothing) Then
                Me.onBeginNotifyUserAliveDelegate = AddressOf Me.OnBeginNotifyUserAlive
            End If
            If (Me.onEndNotifyUserAliveDelegate Is Nothing) Then
                Me.onEndNotifyUserAliveDelegate = AddressOf Me.OnEndNotifyUserAlive
            End If
            If (Me.onNotifyUserAliveCompletedDelegate Is Nothing) Then
                Me.onNotifyUserAliveCompletedDelegate = AddressOf Me.OnNotifyUserAliveCompleted
            End If
            ' The Long is boxed into a one-element array here and unboxed at index 0 in
            ' OnBeginNotifyUserAlive.
            MyBase.InvokeAsync(Me.onBeginNotifyUserAliveDelegate, New Object() {e}, Me.onEndNotifyUserAliveDelegate, Me.onNotifyUserAliveCompletedDelegate, userState)
        End Sub

        ''' <summary>
        ''' The contract's LogOut is implemented under this prefixed name, which leaves the plain
        ''' name LogOut for the String overload. Callers reach this member by casting the client to
        ''' TradeDeskWSSoap.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_LogOut(ByVal request As garleDor.TradeDeskWS.LogOutRequest) As garleDor.TradeDeskWS.LogOutResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.LogOut
            ' The request goes to the channel exactly as given. A caller using this member
            ' directly must build the request and its Body, which the String overload otherwise
            ' does for them.
            Return MyBase.Channel.LogOut(request)
        End Function

        ''' <summary>
        ''' Blocks the calling thread until the service replies or the call fails. From a UI thread,
        ''' LogOutAsync avoids freezing the interface, because its completion is posted back to that
        ''' thread.
        ''' </summary>
        Public Function LogOut(ByVal e As String) As Boolean
            ' A new request and body are built for every call, so concurrent calls never share a
            ' message object.
            Dim inValue As garleDor.TradeDeskWS.LogOutRequest = New garleDor.TradeDeskWS.LogOutRequest
            ' The body is assigned a fresh object here rather than relying on what the request's
            ' constructor sets up, so e lands in this call's own body.
            inValue.Body = New garleDor.TradeDeskWS.LogOutRequestBody
            inValue.Body.e = e
            ' The call goes through the interface, so it reaches
            ' TradeDeskWS_TradeDeskWSSoap_LogOut, the member bound to the contract. The String
            ' overload is not part of the contract and only wraps and unwraps the message.
            Dim retVal As garleDor.TradeDeskWS.LogOutResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).LogOut(inValue)
            ' Only the Boolean result is returned; the response wrapper is discarded.
            Return retVal.Body.LogOutResult
        End Function

        ''' <summary>
        ''' Contract implementation of BeginLogOut under a prefixed name. The String overload below
        ''' wraps its argument and routes here through the interface cast.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_BeginLogOut(ByVal request As garleDor.TradeDeskWS.LogOutRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginLogOut
            ' Callback and asyncState are handed to the channel unchanged. The IAsyncResult it
            ' returns must later go to EndLogOut or to the interface's EndLogOut.
            Return MyBase.Channel.BeginLogOut(request, callback, asyncState)
        End Function

        ''' <summary>
        ''' Builds the same request as the synchronous LogOut, then starts the call without
        ''' blocking. Pair it with EndLogOut(IAsyncResult) to get the Boolean.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginLogOut(ByVal e As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As garleDor.TradeDeskWS.LogOutRequest = New garleDor.TradeDeskWS.LogOutRequest
            inValue.Body = New garleDor.TradeDeskWS.LogOutRequestBody
            inValue.Body.e = e
            ' The interface cast reaches TradeDeskWS_TradeDeskWSSoap_BeginLogOut. callback and
            ' asyncState pass through, so the callback sees the AsyncState the caller supplied.
            Return CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).BeginLogOut(inValue, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the whole LogOutResponse. This suits callers that began through the interface
        ''' and need the message rather than only its Boolean.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_EndLogOut(ByVal result As System.IAsyncResult) As garleDor.TradeDeskWS.LogOutResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndLogOut
            ' Rethrows any fault or communication error raised by the call started with the
            ' matching IAsyncResult.
            Return MyBase.Channel.EndLogOut(result)
        End Function

        ''' <summary>
        ''' Unwraps the response from the interface's EndLogOut to its Boolean. It needs the
        ''' IAsyncResult from BeginLogOut(String) or from the interface's BeginLogOut.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndLogOut(ByVal result As System.IAsyncResult) As Boolean
            ' The cast routes to TradeDeskWS_TradeDeskWSSoap_EndLogOut, the member bound to the
            ' contract. Any failure from the call is rethrown here, before the Body is read.
            Dim retVal As garleDor.TradeDeskWS.LogOutResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).EndLogOut(result)
            Return retVal.Body.LogOutResult
        End Function

        ''' <summary>
        ''' InvokeAsync calls this on the thread that called LogOutAsync, before LogOutAsync
        ''' returns. A slow start here therefore delays the caller.
        ''' </summary>
        Private Function OnBeginLogOut(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Index 0 holds the String that LogOutAsync packed.
            Dim e As String = CType(inValues(0), String)
            ' Reuses BeginLogOut(String), so the request is wrapped the same way on the callback
            ' path and on the event path.
            Return Me.BeginLogOut(e, callback, asyncState)
        End Function

        ''' <summary>
        ''' Converts the Boolean from EndLogOut into the object array that InvokeAsync stores as
        ''' Results. If EndLogOut throws, no array is returned and the exception is reported
        ''' instead.
        ''' </summary>
        Private Function OnEndLogOut(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As Boolean = Me.EndLogOut(result)
            Return New Object() {retVal}
        End Function

        ''' <summary>
        ''' If nobody handles LogOutCompleted, the outcome of LogOutAsync is discarded. A failed
        ''' log-out then leaves no trace on the client side.
        ''' </summary>
        Private Sub OnLogOutCompleted(ByVal state As Object)
            ' The event field is read once for the Nothing check. Handlers added after the call
            ' began still receive the event, as long as they are attached before this callback
            ' runs.
            If (Not (Me.LogOutCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' LogOutCompletedEventArgs gets the array from OnEndLogOut unchanged. On failure
                ' Results may hold no value, so handlers must look at Error first.
                RaiseEvent LogOutCompleted(Me, New LogOutCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        Public Sub LogOutAsync(ByVal e As String)
            ' Starts the log-out with no userState. If one is needed to match the reply, use the
            ' two-argument overload.
            Me.LogOutAsync(e, Nothing)
        End Sub

        ''' <summary>
        ''' All LogOutAsync calls raise the one LogOutCompleted event, so userState is the only way
        ''' to match a completion to its call.
        ''' </summary>
        Public Sub LogOutAsync(ByVal e As String, ByVal userState As Object)
            ' The three fields are filled once per client instance and reused by every later
            ' LogOutAsync call, so repeated calls allocate no new delegates.
            If (Me.onBeginLogOutDelegate Is Nothing) Then
                Me.onBeginLogOutDelegate = AddressOf Me.OnBeginLogOut
            End If
            If (Me.onEndLogOutDelegate Is Nothing) Then
                Me.onEndLogOutDelegate = AddressOf Me.OnEndLogOut
            End If
            If (Me.onLogOutCompletedDelegate Is Nothing) Then
                Me.onLogOutCompletedDelegate = AddressOf Me.OnLogOutCompleted
            End If
            ' For LogOutAsync("abc"), the array is {"abc"}. OnBeginLogOut reads "abc" back from
            ' slot 0 and passes it to BeginLogOut.
            MyBase.InvokeAsync(Me.onBeginLogOutDelegate, New Object() {e}, Me.onEndLogOutDelegate, Me.onLogOutCompletedDelegate, userState)
        End Sub

        ''' <summary>
        ''' The contract member keeps its plain name here. It differs from the parameterless wrapper
        ''' below only in its parameter list, so the two coexist as overloads.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function GetCurrentVerion(ByVal request As garleDor.TradeDeskWS.GetCurrentVerionRequest) As garleDor.TradeDeskWS.GetCurrentVerionResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.GetCurrentVerion
            ' The caller's request object is sent as it stands. The parameterless overload instead
            ' builds a new request with an empty body.
            Return MyBase.Channel.GetCurrentVerion(request)
        End Function

        ''' <summary>
        ''' GetCurrentVerionRequestBody has no fields set, so the request goes out with an empty
        ''' body.
        ''' </summary>
        Public Function GetCurrentVerion() As String
            Dim inValue As garleDor.TradeDeskWS.GetCurrentVerionRequest = New garleDor.TradeDeskWS.GetCurrentVerionRequest
            inValue.Body = New garleDor.TradeDeskWS.GetCurrentVerionRequestBody
            ' The interface cast selects the overload bound to the contract, which takes the
            ' request wrapper, rather than recursing into this parameterless method.
            Dim retVal As garleDor.TradeDeskWS.GetCurrentVerionResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).GetCurrentVerion(inValue)
            ' Returns the string the service sent. This client does not parse or compare it.
            Return retVal.Body.GetCurrentVerionResult
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginGetCurrentVerion(ByVal request As garleDor.TradeDeskWS.GetCurrentVerionRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginGetCurrentVerion
            ' The channel starts the call and returns at once. Completion is signalled through
            ' callback and through the returned IAsyncResult.
            Return MyBase.Channel.BeginGetCurrentVerion(request, callback, asyncState)
        End Function

        ''' <summary>
        ''' Builds the empty request itself, so callers on the Begin/End path need no wrapper type.
        ''' Use EndGetCurrentVerion(IAsyncResult) to read the string.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginGetCurrentVerion(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As garleDor.TradeDeskWS.GetCurrentVerionRequest = New garleDor.TradeDeskWS.GetCurrentVerionRequest
            inValue.Body = New garleDor.TradeDeskWS.GetCurrentVerionRequestBody
            ' Routes through the interface so the request reaches the contract's
            ' BeginGetCurrentVerion, which this class implements above.
            Return CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).BeginGetCurrentVerion(inValue, callback, asyncState)
        End Function

        ''' <summary>
        ''' The prefixed End returns the full response. The public EndGetCurrentVerion below unwraps
        ''' it to the string.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_EndGetCurrentVerion(ByVal result As System.IAsyncResult) As garleDor.TradeDeskWS.GetCurrentVerionResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndGetCurrentVerion
            ' Any fault from the call surfaces here, when End is called, not when Begin was
            ' called.
            Return MyBase.Channel.EndGetCurrentVerion(result)
        End Function

        ''' <summary>
        ''' Works with an IAsyncResult from either BeginGetCurrentVerion overload, since both reach
        ''' the same contract member.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndGetCurrentVerion(ByVal result As System.IAsyncResult) As String
            ' The interface cast reaches TradeDeskWS_TradeDeskWSSoap_EndGetCurrentVerion, which
            ' blocks until the call completes if it has not yet finished.
            Dim retVal As garleDor.TradeDeskWS.GetCurrentVerionResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).EndGetCurrentVerion(result)
            Return retVal.Body.GetCurrentVerionResult
        End Function

        ''' <summary>
        ''' inValues is unused because GetCurrentVerionAsync always passes Nothing. The empty
        ''' request body is built inside BeginGetCurrentVerion instead.
        ''' </summary>
        Private Function OnBeginGetCurrentVerion(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginGetCurrentVerion(callback, asyncState)
        End Function

        ''' <summary>
        ''' Produces the single-element results array. For a reply of "1.2", Results is {"1.2"}.
        ''' </summary>
        Private Function OnEndGetCurrentVerion(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndGetCurrentVerion(result)
            Return New Object() {retVal}
        End Function

        Private Sub OnGetCurrentVerionCompleted(ByVal state As Object)
            ' Without a handler, both the version string and any error from GetCurrentVerionAsync
            ' are discarded.
            If (Not (Me.GetCurrentVerionCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' Each completion gets its own GetCurrentVerionCompletedEventArgs, built from the
                ' base-class arguments passed in as state.
                RaiseEvent GetCurrentVerionCompleted(Me, New GetCurrentVerionCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        Public Sub GetCurrentVerionAsync()
            ' Starts the call with no userState. That is enough when only one
            ' GetCurrentVerionAsync call is outstanding.
            Me.GetCurrentVerionAsync(Nothing)
        End Sub

        ''' <summary>
        ''' All GetCurrentVerionAsync calls raise the one GetCurrentVerionCompleted event, so
        ''' userState is the only way to tell their completions apart.
        ''' </summary>
        Public Sub GetCurrentVerionAsync(ByVal userState As Object)
            ' The start, end and completed delegates are created on first use and kept in their
            ' fields for all later calls on this client.
            If (Me.onBeginGetCurrentVerionDelegate Is Nothing) Then
                Me.onBeginGetCurrentVerionDelegate = AddressOf Me.OnBeginGetCurrentVerion
            End If
            If (Me.onEndGetCurrentVerionDelegate Is Nothing) Then
                Me.onEndGetCurrentVerionDelegate = AddressOf Me.OnEndGetCurrentVerion
            End If
            If (Me.onGetCurrentVerionCompletedDelegate Is Nothing) Then
                Me.onGetCurrentVerionCompletedDelegate = AddressOf Me.OnGetCurrentVerionCompleted
            End If
            ' Nothing is passed as inValues because the operation has no arguments, and
            ' OnBeginGetCurrentVerion never reads the array. If a parameter is added, both places
            ' must change, or reading inValues(0) would fail on the null array.
            MyBase.InvokeAsync(Me.onBeginGetCurrentVerionDelegate, Nothing, Me.onEndGetCurrentVerionDelegate, Me.onGetCurrentVerionCompletedDelegate, userState)
        End Sub

        ''' <summary>
        ''' The contract's GetCurrentVersionWPF keeps its plain name and overloads with the
        ''' parameterless wrapper by parameter list.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function GetCurrentVersionWPF(ByVal request As garleDor.TradeDeskWS.GetCurrentVersionWPFRequest) As garleDor.TradeDeskWS.GetCurrentVersionWPFResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.GetCurrentVersionWPF
            ' The request is sent unchanged. Callers using this member must supply the Body
            ' themselves.
            Return MyBase.Channel.GetCurrentVersionWPF(request)
        End Function

        ''' <summary>
        ''' The request body carries no values; only the returned string matters.
        ''' </summary>
        Public Function GetCurrentVersionWPF() As String
            ' A new request is built for each call, so concurrent callers never share a message
            ' object.
            Dim inValue As garleDor.TradeDeskWS.GetCurrentVersionWPFRequest = New garleDor.TradeDeskWS.GetCurrentVersionWPFRequest
            inValue.Body = New garleDor.TradeDeskWS.GetCurrentVersionWPFRequestBody
            ' The cast reaches the contract overload that takes a request, not this parameterless
            ' method.
            Dim retVal As garleDor.TradeDeskWS.GetCurrentVersionWPFResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).GetCurrentVersionWPF(inValue)
            ' Returns the version string as the service sent it. Nothing here parses it or
            ' compares it with GetCurrentVerion.
            Return retVal.Body.GetCurrentVersionWPFResult
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginGetCurrentVersionWPF(ByVal request As garleDor.TradeDeskWS.GetCurrentVersionWPFRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginGetCurrentVersionWPF
            ' Callback and asyncState go straight to the channel. The returned IAsyncResult must
            ' be passed to one of the End members.
            Return MyBase.Channel.BeginGetCurrentVersionWPF(request, callback, asyncState)
        End Function

        ''' <summary>
        ''' Builds the empty request, then starts the call without blocking. Pair it with
        ''' EndGetCurrentVersionWPF(IAsyncResult).
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginGetCurrentVersionWPF(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As garleDor.TradeDeskWS.GetCurrentVersionWPFRequest = New garleDor.TradeDeskWS.GetCurrentVersionWPFRequest
            inValue.Body = New garleDor.TradeDeskWS.GetCurrentVersionWPFRequestBody
            ' The interface cast reaches the contract's BeginGetCurrentVersionWPF, which forwards
            ' to the channel.
            Return CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).BeginGetCurrentVersionWPF(inValue, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the raw response for callers that started through the interface.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_EndGetCurrentVersionWPF(ByVal result As System.IAsyncResult) As garleDor.TradeDeskWS.GetCurrentVersionWPFResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndGetCurrentVersionWPF
            ' Rethrows any failure of the call tied to result.
            Return MyBase.Channel.EndGetCurrentVersionWPF(result)
        End Function

        ''' <summary>
        ''' Unwraps the response to its string, whichever BeginGetCurrentVersionWPF overload started
        ''' the call.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndGetCurrentVersionWPF(ByVal result As System.IAsyncResult) As String
            ' The cast routes to the prefixed End member bound to the contract.
            Dim retVal As garleDor.TradeDeskWS.GetCurrentVersionWPFResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).EndGetCurrentVersionWPF(result)
            Return retVal.Body.GetCurrentVersionWPFResult
        End Function

        ''' <summary>
        ''' inValues is ignored, since GetCurrentVersionWPFAsync passes Nothing and the request body
        ''' is built inside BeginGetCurrentVersionWPF.
        ''' </summary>
        Private Function OnBeginGetCurrentVersionWPF(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginGetCurrentVersionWPF(callback, asyncState)
        End Function

        ''' <summary>
        ''' If EndGetCurrentVersionWPF throws, no array is returned and the base class reports the
        ''' exception through the completed event's Error.
        ''' </summary>
        Private Function OnEndGetCurrentVersionWPF(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndGetCurrentVersionWPF(result)
            ' One element, the version string. The event arguments are built from this array.
            Return New Object() {retVal}
        End Function

        Private Sub OnGetCurrentVersionWPFCompleted(ByVal state As Object)
            ' No handler means both the result and any failure of GetCurrentVersionWPFAsync are
            ' lost.
            If (Not (Me.GetCurrentVersionWPFCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' The base-class arguments are copied field by field into a new
                ' GetCurrentVersionWPFCompletedEventArgs for each completion.
                RaiseEvent GetCurrentVersionWPFCompleted(Me, New GetCurrentVersionWPFCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        Public Sub GetCurrentVersionWPFAsync()
            ' Passes Nothing as userState, which is adequate for a single outstanding call.
            Me.GetCurrentVersionWPFAsync(Nothing)
        End Sub

        ''' <summary>
        ''' Every call shares GetCurrentVersionWPFCompleted, so pass a distinct userState to match a
        ''' reply to its call.
        ''' </summary>
        Public Sub GetCurrentVersionWPFAsync(ByVal userState As Object)
            ' Each delegate is created only while its field is still Nothing and is then reused on
            ' later calls.
            If (Me.onBeginGetCurrentVersionWPFDelegate Is Nothing) Then
                Me.onBeginGetCurrentVersionWPFDelegate = AddressOf Me.OnBeginGetCurrentVersionWPF
            End If
            If (Me.onEndGetCurrentVersionWPFDelegate Is Nothing) Then
                Me.onEndGetCurrentVersionWPFDelegate = AddressOf Me.OnEndGetCurrentVersionWPF
            End If
            If (Me.onGetCurrentVersionWPFCompletedDelegate Is Nothing) Then
                Me.onGetCurrentVersionWPFCompletedDelegate = AddressOf Me.OnGetCurrentVersionWPFCompleted
            End If
            ' The operation takes no arguments, so inValues is Nothing.
            ' OnBeginGetCurrentVersionWPF ignores it.
            MyBase.InvokeAsync(Me.onBeginGetCurrentVersionWPFDelegate, Nothing, Me.onEndGetCurrentVersionWPFDelegate, Me.onGetCurrentVersionWPFCompletedDelegate, userState)
        End Sub

        ''' <summary>
        ''' The contract's GetInstallInstructionsWPF keeps its plain name, beside the parameterless
        ''' overload that builds the request.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function GetInstallInstructionsWPF(ByVal request As garleDor.TradeDeskWS.GetInstallInstructionsWPFRequest) As garleDor.TradeDeskWS.GetInstallInstructionsWPFResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.GetInstallInstructionsWPF
            ' The request is passed to the channel unchanged.
            Return MyBase.Channel.GetInstallInstructionsWPF(request)
        End Function

        ''' <summary>
        ''' An empty request is sent, and the returned string is passed back to the caller
        ''' unchanged.
        ''' </summary>
        Public Function GetInstallInstructionsWPF() As String
            ' A fresh request and body are created for each call.
            Dim inValue As garleDor.TradeDeskWS.GetInstallInstructionsWPFRequest = New garleDor.TradeDeskWS.GetInstallInstructionsWPFRequest
            inValue.Body = New garleDor.TradeDeskWS.GetInstallInstructionsWPFRequestBody
            ' The interface cast reaches the contract overload that takes a request.
            Dim retVal As garleDor.TradeDeskWS.GetInstallInstructionsWPFResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).GetInstallInstructionsWPF(inValue)
            Return retVal.Body.GetInstallInstructionsWPFResult
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginGetInstallInstructionsWPF(ByVal request As garleDor.TradeDeskWS.GetInstallInstructionsWPFRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginGetInstallInstructionsWPF
            ' Starts the call on the channel, which signals callback on completion.
            Return MyBase.Channel.BeginGetInstallInstructionsWPF(request, callback, asyncState)
        End Function

        ''' <summary>
        ''' Builds the empty request and starts the call. Read the string back with
        ''' EndGetInstallInstructionsWPF(IAsyncResult).
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginGetInstallInstructionsWPF(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As garleDor.TradeDeskWS.GetInstallInstructionsWPFRequest = New garleDor.TradeDeskWS.GetInstallInstructionsWPFRequest
            inValue.Body = New garleDor.TradeDeskWS.GetInstallInstructionsWPFRequestBody
            ' Routes through the interface to the contract's Begin member.
            Return CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).BeginGetInstallInstructionsWPF(inValue, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the raw response wrapper for callers that started through the interface.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_EndGetInstallInstructionsWPF(ByVal result As System.IAsyncResult) As garleDor.TradeDeskWS.GetInstallInstructionsWPFResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndGetInstallInstructionsWPF
            ' Any fault from the call is rethrown here.
            Return MyBase.Channel.EndGetInstallInstructionsWPF(result)
        End Function

        ''' <summary>
        ''' Unwraps the instructions string from the response of either Begin overload.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndGetInstallInstructionsWPF(ByVal result As System.IAsyncResult) As String
            ' The cast selects the prefixed End member bound to the contract.
            Dim retVal As garleDor.TradeDeskWS.GetInstallInstructionsWPFResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).EndGetInstallInstructionsWPF(result)
            Return retVal.Body.GetInstallInstructionsWPFResult
        End Function

        ''' <summary>
        ''' inValues is unused, because GetInstallInstructionsWPFAsync passes Nothing.
        ''' </summary>
        Private Function OnBeginGetInstallInstructionsWPF(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginGetInstallInstructionsWPF(callback, asyncState)
        End Function

        ''' <summary>
        ''' Boxes the instructions string as the only result. An exception from End replaces the
        ''' array with an error.
        ''' </summary>
        Private Function OnEndGetInstallInstructionsWPF(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndGetInstallInstructionsWPF(result)
            Return New Object() {retVal}
        End Function

        Private Sub OnGetInstallInstructionsWPFCompleted(ByVal state As Object)
            ' Without a handler on GetInstallInstructionsWPFCompleted, the reply and any error are
            ' dropped.
            If (Not (Me.GetInstallInstructionsWPFCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' A new arguments object is created for each completion.
                RaiseEvent GetInstallInstructionsWPFCompleted(Me, New GetInstallInstructionsWPFCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        Public Sub GetInstallInstructionsWPFAsync()
            ' No userState is attached, so every completion from this overload reports Nothing in
            ' UserState.
            Me.GetInstallInstructionsWPFAsync(Nothing)
        End Sub

        ''' <summary>
        ''' Use a distinct userState when several of these calls may be in flight at once.
        ''' </summary>
        Public Sub GetInstallInstructionsWPFAsync(ByVal userState As Object)
            ' The delegates are built on the first call and kept for the life of the client.
            If (Me.onBeginGetInstallInstructionsWPFDelegate Is Nothing) Then
                Me.onBeginGetInstallInstructionsWPFDelegate = AddressOf Me.OnBeginGetInstallInstructionsWPF
            End If
            If (Me.onEndGetInstallInstructionsWPFDelegate Is Nothing) Then
                Me.onEndGetInstallInstructionsWPFDelegate = AddressOf Me.OnEndGetInstallInstructionsWPF
            End If
            If (Me.onGetInstallInstructionsWPFCompletedDelegate Is Nothing) Then
                Me.onGetInstallInstructionsWPFCompletedDelegate = AddressOf Me.OnGetInstallInstructionsWPFCompleted
            End If
            ' No inputs are needed, so inValues is Nothing, and OnBeginGetInstallInstructionsWPF
            ' does not touch it.
            MyBase.InvokeAsync(Me.onBeginGetInstallInstructionsWPFDelegate, Nothing, Me.onEndGetInstallInstructionsWPFDelegate, Me.onGetInstallInstructionsWPFCompletedDelegate, userState)
        End Sub

        ''' <summary>
        ''' Contract member that sends a UserIsValidRequest built by the caller. The four-string
        ''' overload builds one for you.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function UserIsValid(ByVal request As garleDor.TradeDeskWS.UserIsValidRequest) As garleDor.TradeDeskWS.UserIsValidResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.UserIsValid
            ' The request wrapper goes to the channel unchanged.
            Return MyBase.Channel.UserIsValid(request)
        End Function

        ''' <summary>
        ''' Returns a String, not a Boolean. The text comes from the service and callers must
        ''' interpret it. All four values go into the body unchanged.
        ''' </summary>
        Public Function UserIsValid(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String) As String
            ' A fresh request is built for each call, so two concurrent validations never share
            ' body fields.
            Dim inValue As garleDor.TradeDeskWS.UserIsValidRequest = New garleDor.TradeDeskWS.UserIsValidRequest
            inValue.Body = New garleDor.TradeDeskWS.UserIsValidRequestBody
            inValue.Body.UserName = UserName
            ' The password is a plain body field. Whether it is protected in transit depends on
            ' the binding this client was constructed with.
            inValue.Body.Password = Password
            inValue.Body.MACID = MACID
            inValue.Body.NewMACID = NewMACID
            ' The interface cast reaches the contract's UserIsValid rather than recursing into
            ' this overload, which has a different parameter list.
            Dim retVal As garleDor.TradeDeskWS.UserIsValidResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).UserIsValid(inValue)
            Return retVal.Body.UserIsValidResult
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginUserIsValid(ByVal request As garleDor.TradeDeskWS.UserIsValidRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginUserIsValid
            ' Callback and asyncState are passed through to the channel unchanged.
            Return MyBase.Channel.BeginUserIsValid(request, callback, asyncState)
        End Function

        ''' <summary>
        ''' Fills the same four body fields as UserIsValid, then starts the call through the
        ''' interface member.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginUserIsValid(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As garleDor.TradeDeskWS.UserIsValidRequest = New garleDor.TradeDeskWS.UserIsValidRequest
            inValue.Body = New garleDor.TradeDeskWS.UserIsValidRequestBody
            inValue.Body.UserName = UserName
            inValue.Body.Password = Password
            inValue.Body.MACID = MACID
            inValue.Body.NewMACID = NewMACID
            ' The interface cast reaches the contract's BeginUserIsValid, declared just above.
            Return CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).BeginUserIsValid(inValue, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the full UserIsValidResponse for callers that started through the interface.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_EndUserIsValid(ByVal result As System.IAsyncResult) As garleDor.TradeDeskWS.UserIsValidResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndUserIsValid
            ' Rethrows any fault from the call tied to result.
            Return MyBase.Channel.EndUserIsValid(result)
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndUserIsValid(ByVal result As System.IAsyncResult) As String
            ' Returns the service's string result for a call started by either BeginUserIsValid
            ' overload.
            Dim retVal As garleDor.TradeDeskWS.UserIsValidResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).EndUserIsValid(result)
            ' The String from the service is passed back without interpretation.
            Return retVal.Body.UserIsValidResult
        End Function

        ''' <summary>
        ''' These indices are the same positions that UserIsValidAsync packed. If one list changes
        ''' without the other, the fields are swapped with no error, because every value is a
        ''' String.
        ''' </summary>
        Private Function OnBeginUserIsValid(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim UserName As String = CType(inValues(0), String)
            Dim Password As String = CType(inValues(1), String)
            Dim MACID As String = CType(inValues(2), String)
            Dim NewMACID As String = CType(inValues(3), String)
            Return Me.BeginUserIsValid(UserName, Password, MACID, NewMACID, callback, asyncState)
        End Function

        ''' <summary>
        ''' The String result is boxed as element 0 of the results read by the completed event.
        ''' </summary>
        Private Function OnEndUserIsValid(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndUserIsValid(result)
            Return New Object() {retVal}
        End Function

        ''' <summary>
        ''' The validation result and any failure exist only in the event arguments. Without a
        ''' handler on UserIsValidCompleted, the caller never sees either.
        ''' </summary>
        Private Sub OnUserIsValidCompleted(ByVal state As Object)
            ' A handler must be attached before UserIsValidAsync is called, or the result and any
            ' error are discarded.
            If (Not (Me.UserIsValidCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' UserState is copied through unchanged, so a handler can match this completion to
                ' the call that passed it.
                RaiseEvent UserIsValidCompleted(Me, New UserIsValidCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        Public Sub UserIsValidAsync(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String)
            ' Starts validation with no userState.
            Me.UserIsValidAsync(UserName, Password, MACID, NewMACID, Nothing)
        End Sub

        ''' <summary>
        ''' All UserIsValidAsync calls share UserIsValidCompleted. Pass a distinct userState to tell
        ''' them apart.
        ''' </summary>
        Public Sub UserIsValidAsync(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal userState As Object)
            ' The delegates are created on the first call and reused on later calls on this
            ' client.
            If (Me.onBeginUserIsValidDelegate Is Nothing) Then
                Me.onBeginUserIsValidDelegate = AddressOf Me.OnBeginUserIsValid
            End If
            If (Me.onEndUserIsValidDelegate Is Nothing) Then
                Me.onEndUserIsValidDelegate = AddressOf Me.OnEndUserIsValid
            End If
            If (Me.onUserIsValidCompletedDelegate Is Nothing) Then
                Me.onUserIsValidCompletedDelegate = AddressOf Me.OnUserIsValidCompleted
            End If
            ' The order of this array must match the indices read back in OnBeginUserIsValid: 0
            ' UserName, 1 Password, 2 MACID, 3 NewMACID. All four are String, so swapping two
            ' entries still compiles and runs, but it sends, for example, the password in the
            ' MACID field.
            MyBase.InvokeAsync(Me.onBeginUserIsValidDelegate, New Object() {UserName, Password, MACID, NewMACID}, Me.onEndUserIsValidDelegate, Me.onUserIsValidCompletedDelegate, userState)
        End Sub

        ''' <summary>
        ''' Contract member for UserIsValidWithVersion, which takes a caller-built request.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function UserIsValidWithVersion(ByVal request As garleDor.TradeDeskWS.UserIsValidWithVersionRequest) As garleDor.TradeDeskWS.UserIsValidWithVersionResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.UserIsValidWithVersion
            ' The request is sent to the channel as given.
            Return MyBase.Channel.UserIsValidWithVersion(request)
        End Function

        ''' <summary>
        ''' Same as UserIsValid plus Version. All five strings are placed in the body exactly as
        ''' passed.
        ''' </summary>
        Public Function UserIsValidWithVersion(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal Version As String) As String
            ' Each call builds its own request, so concurrent calls do not share fields.
            Dim inValue As garleDor.TradeDeskWS.UserIsValidWithVersionRequest = New garleDor.TradeDeskWS.UserIsValidWithVersionRequest
            inValue.Body = New garleDor.TradeDeskWS.UserIsValidWithVersionRequestBody
            inValue.Body.UserName = UserName
            inValue.Body.Password = Password
            inValue.Body.MACID = MACID
            inValue.Body.NewMACID = NewMACID
            ' Version is the only body field beyond those of UserIsValid. It is set last but
            ' carries no ordering rule of its own.
            inValue.Body.Version = Version
            ' The interface cast reaches the contract overload that takes the request wrapper.
            Dim retVal As garleDor.TradeDeskWS.UserIsValidWithVersionResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).UserIsValidWithVersion(inValue)
            ' Returns the service's String as is. Callers must interpret it, as with UserIsValid.
            Return retVal.Body.UserIsValidWithVersionResult
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginUserIsValidWithVersion(ByVal request As garleDor.TradeDeskWS.UserIsValidWithVersionRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginUserIsValidWithVersion
            ' Starts the call on the channel with the caller's callback and asyncState.
            Return MyBase.Channel.BeginUserIsValidWithVersion(request, callback, asyncState)
        End Function

        ''' <summary>
        ''' Builds the same five-field body as UserIsValidWithVersion, then starts the call without
        ''' blocking.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginUserIsValidWithVersion(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal Version As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As garleDor.TradeDeskWS.UserIsValidWithVersionRequest = New garleDor.TradeDeskWS.UserIsValidWithVersionRequest
            inValue.Body = New garleDor.TradeDeskWS.UserIsValidWithVersionRequestBody
            inValue.Body.UserName = UserName
            inValue.Body.Password = Password
            inValue.Body.MACID = MACID
            inValue.Body.NewMACID = NewMACID
            inValue.Body.Version = Version
            ' The interface cast reaches the contract's BeginUserIsValidWithVersion.
            Return CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).BeginUserIsValidWithVersion(inValue, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the full response for callers that started through the interface.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_EndUserIsValidWithVersion(ByVal result As System.IAsyncResult) As garleDor.TradeDeskWS.UserIsValidWithVersionResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndUserIsValidWithVersion
            ' Any fault is rethrown here.
            Return MyBase.Channel.EndUserIsValidWithVersion(result)
        End Function

        ''' <summary>
        ''' Unwraps the String result from the response of either Begin overload.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndUserIsValidWithVersion(ByVal result As System.IAsyncResult) As String
            ' The cast routes to the prefixed End member bound to the contract.
            Dim retVal As garleDor.TradeDeskWS.UserIsValidWithVersionResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).EndUserIsValidWithVersion(result)
            Return retVal.Body.UserIsValidWithVersionResult
        End Function

        ''' <summary>
        ''' Index 4 holds Version, and indices 0 to 3 keep the same layout as UserIsValid. The two
        ''' operations look alike, so edit each one on its own.
        ''' </summary>
        Private Function OnBeginUserIsValidWithVersion(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim UserName As String = CType(inValues(0), String)
            Dim Password As String = CType(inValues(1), String)
            Dim MACID As String = CType(inValues(2), String)
            Dim NewMACID As String = CType(inValues(3), String)
            Dim Version As String = CType(inValues(4), String)
            ' For UserIsValidWithVersionAsync("u","p","m1","m2","v3"), slot 4 yields "v3" as
            ' Version, and slots 0 to 3 map exactly as in OnBeginUserIsValid.
            Return Me.BeginUserIsValidWithVersion(UserName, Password, MACID, NewMACID, Version, callback, asyncState)
        End Function

        ''' <summary>
        ''' Boxes the String reply as the single result for the completed event.
        ''' </summary>
        Private Function OnEndUserIsValidWithVersion(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndUserIsValidWithVersion(result)
            Return New Object() {retVal}
        End Function

        Private Sub OnUserIsValidWithVersionCompleted(ByVal state As Object)
            ' Without a handler, the outcome of UserIsValidWithVersionAsync is discarded.
            If (Not (Me.UserIsValidWithVersionCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' A new arguments object is built for each completion, carrying UserState through
                ' unchanged.
                RaiseEvent UserIsValidWithVersionCompleted(Me, New UserIsValidWithVersionCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        Public Sub UserIsValidWithVersionAsync(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal Version As String)
            ' Starts the call with Nothing as userState.
            Me.UserIsValidWithVersionAsync(UserName, Password, MACID, NewMACID, Version, Nothing)
        End Sub

        Public Sub UserIsValidWithVersionAsync(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal Version As String, ByVal userState As Object)
            ' Delegates are built on the first UserIsValidWithVersionAsync call and reused
            ' afterwards.
            If (Me.onBeginUserIsValidWithVersionDelegate Is Nothing) Then
                Me.onBeginUserIsValidWithVersionDelegate = AddressOf Me.OnBeginUserIsValidWithVersion
            End If
            If (Me.onEndUserIsValidWithVersionDelegate Is Nothing) Then
                Me.onEndUserIsValidWithVersionDelegate = AddressOf Me.OnEndUserIsValidWithVersion
            End If
            If (Me.onUserIsValidWithVersionCompletedDelegate Is Nothing) Then
                Me.onUserIsValidWithVersionCompletedDelegate = AddressOf Me.OnUserIsValidWithVersionCompleted
            End If
            ' The packing order is UserName, Password, MACID, NewMACID, Version.
            ' OnBeginUserIsValidWithVersion reads Version from index 4. Adding a field means
            ' changing the array here and the indices there together.
            MyBase.InvokeAsync(Me.onBeginUserIsValidWithVersionDelegate, New Object() {UserName, Password, MACID, NewMACID, Version}, Me.onEndUserIsValidWithVersionDelegate, Me.onUserIsValidWithVersionCompletedDelegate, userState)
        End Sub

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function SendTextMessage(ByVal request As garleDor.TradeDeskWS.SendTextMessageRequest) As garleDor.TradeDeskWS.SendTextMessageResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.SendTextMessage
            ' The caller's request wrapper is passed to the channel unchanged.
            Return MyBase.Channel.SendTextMessage(request)
        End Function

        ''' <summary>
        ''' Parameter order is ToEmail, Subject, Message, FromEmail. The Boolean is whatever the
        ''' service reports; this client does not send mail itself.
        ''' </summary>
        Public Function SendTextMessage(ByVal ToEmail As String, ByVal Subject As String, ByVal Message As String, ByVal FromEmail As String) As Boolean
            ' A fresh request is built for each call.
            Dim inValue As garleDor.TradeDeskWS.SendTextMessageRequest = New garleDor.TradeDeskWS.SendTextMessageRequest
            inValue.Body = New garleDor.TradeDeskWS.SendTextMessageRequestBody
            inValue.Body.ToEmail = ToEmail
            inValue.Body.Subject = Subject
            inValue.Body.Message = Message
            ' All four fields are copied as given, with nothing checked here. Any validation of
            ' addresses happens, if at all, on the service side.
            inValue.Body.FromEmail = FromEmail
            ' The interface cast reaches the contract's SendTextMessage, which takes the request
            ' wrapper.
            Dim retVal As garleDor.TradeDeskWS.SendTextMessageResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).SendTextMessage(inValue)
            Return retVal.Body.SendTextMessageResult
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginSendTextMessage(ByVal request As garleDor.TradeDeskWS.SendTextMessageRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginSendTextMessage
            ' Starts the call on the channel. Completion is reported through callback and the
            ' returned IAsyncResult.
            Return MyBase.Channel.BeginSendTextMessage(request, callback, asyncState)
        End Function

        ''' <summary>
        ''' Same parameter order as SendTextMessage: ToEmail, Subject, Message, FromEmail. Read the
        ''' Boolean back with EndSendTextMessage(IAsyncResult).
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginSendTextMessage(ByVal ToEmail As String, ByVal Subject As String, ByVal Message As String, ByVal FromEmail As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As garleDor.TradeDeskWS.SendTextMessageRequest = New garleDor.TradeDeskWS.SendTextMessageRequest
            inValue.Body = New garleDor.TradeDeskWS.SendTextMessageRequestBody
            inValue.Body.ToEmail = ToEmail
            inValue.Body.Subject = Subject
            inValue.Body.Message = Message
            inValue.Body.FromEmail = FromEmail
            ' Routes through the interface to the contract's BeginSendTextMessage.
            Return CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).BeginSendTextMessage(inValue, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the raw response wrapper for interface callers.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_EndSendTextMessage(ByVal result As System.IAsyncResult) As garleDor.TradeDeskWS.SendTextMessageResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndSendTextMessage
            ' Rethrows any fault from the call.
            Return MyBase.Channel.EndSendTextMessage(result)
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndSendTextMessage(ByVal result As System.IAsyncResult) As Boolean
            Dim retVal As garleDor.TradeDeskWS.SendTextMessageResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).EndSendTextMessage(result)
            Return retVal.Body.SendTextMessageResult
        End Function

        ''' <summary>
        ''' These indices follow the array built in SendTextMessageAsync. ToEmail is index 0 here
        ''' but index 2 in the branded-message variant.
        ''' </summary>
        Private Function OnBeginSendTextMessage(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim ToEmail As String = CType(inValues(0), String)
            Dim Subject As String = CType(inValues(1), String)
            Dim Message As String = CType(inValues(2), String)
            Dim FromEmail As String = CType(inValues(3), String)
            ' For SendTextMessageAsync("a","s","m","f"), ToEmail is "a" and FromEmail is "f", read
            ' from slots 0 and 3.
            Return Me.BeginSendTextMessage(ToEmail, Subject, Message, FromEmail, callback, asyncState)
        End Function

        ''' <summary>
        ''' Boxes the Boolean as the only result.
        ''' </summary>
        Private Function OnEndSendTextMessage(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As Boolean = Me.EndSendTextMessage(result)
            Return New Object() {retVal}
        End Function

        Private Sub OnSendTextMessageCompleted(ByVal state As Object)
            ' If no handler is attached, the Boolean and any error are dropped.
            If (Not (Me.SendTextMessageCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' Each completion gets its own SendTextMessageCompletedEventArgs.
                RaiseEvent SendTextMessageCompleted(Me, New SendTextMessageCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        Public Sub SendTextMessageAsync(ByVal ToEmail As String, ByVal Subject As String, ByVal Message As String, ByVal FromEmail As String)
            ' No userState is attached to this call.
            Me.SendTextMessageAsync(ToEmail, Subject, Message, FromEmail, Nothing)
        End Sub

        ''' <summary>
        ''' Pass a distinct userState when several messages may be sent at once, since they all
        ''' raise SendTextMessageCompleted.
        ''' </summary>
        Public Sub SendTextMessageAsync(ByVal ToEmail As String, ByVal Subject As String, ByVal Message As String, ByVal FromEmail As String, ByVal userState As Object)
            ' The delegates are cached in their fields after the first call.
            If (Me.onBeginSendTextMessageDelegate Is Nothing) Then
                Me.onBeginSendTextMessageDelegate = AddressOf Me.OnBeginSendTextMessage
            End If
            If (Me.onEndSendTextMessageDelegate Is Nothing) Then
                Me.onEndSendTextMessageDelegate = AddressOf Me.OnEndSendTextMessage
            End If
            If (Me.onSendTextMessageCompletedDelegate Is Nothing) Then
                Me.onSendTextMessageCompletedDelegate = AddressOf Me.OnSendTextMessageCompleted
            End If
            ' The packing order is ToEmail, Subject, Message, FromEmail, which
            ' OnBeginSendTextMessage reads as indices 0 to 3.
            MyBase.InvokeAsync(Me.onBeginSendTextMessageDelegate, New Object() {ToEmail, Subject, Message, FromEmail}, Me.onEndSendTextMessageDelegate, Me.onSendTextMessageCompletedDelegate, userState)
        End Sub

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function SendBrandedMessageSimple(ByVal request As garleDor.TradeDeskWS.SendBrandedMessageSimpleRequest) As garleDor.TradeDeskWS.SendBrandedMessageSimpleResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.SendBrandedMessageSimple
            ' The caller's request is sent unchanged.
            Return MyBase.Channel.SendBrandedMessageSimple(request)
        End Function

        ''' <summary>
        ''' HTMLMessagePart comes first, not ToEmail, which is a different order from
        ''' SendTextMessage. Check the argument order when switching between the two.
        ''' </summary>
        Public Function SendBrandedMessageSimple(ByVal HTMLMessagePart As String, ByVal Subject As String, ByVal ToEmail As String, ByVal FromEmail As String) As Boolean
            ' Each call builds its own request and body.
            Dim inValue As garleDor.TradeDeskWS.SendBrandedMessageSimpleRequest = New garleDor.TradeDeskWS.SendBrandedMessageSimpleRequest
            inValue.Body = New garleDor.TradeDeskWS.SendBrandedMessageSimpleRequestBody
            inValue.Body.HTMLMessagePart = HTMLMessagePart
            inValue.Body.Subject = Subject
            inValue.Body.ToEmail = ToEmail
            inValue.Body.FromEmail = FromEmail
            ' The interface cast reaches the contract overload that takes the request wrapper.
            Dim retVal As garleDor.TradeDeskWS.SendBrandedMessageSimpleResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).SendBrandedMessageSimple(inValue)
            ' Returns the service's Boolean. This client builds no mail itself.
            Return retVal.Body.SendBrandedMessageSimpleResult
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginSendBrandedMessageSimple(ByVal request As garleDor.TradeDeskWS.SendBrandedMessageSimpleRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginSendBrandedMessageSimple
            ' Starts the call on the channel with the given callback and asyncState.
            Return MyBase.Channel.BeginSendBrandedMessageSimple(request, callback, asyncState)
        End Function

        ''' <summary>
        ''' Same argument order as SendBrandedMessageSimple, with HTMLMessagePart first. Pair it
        ''' with EndSendBrandedMessageSimple(IAsyncResult).
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginSendBrandedMessageSimple(ByVal HTMLMessagePart As String, ByVal Subject As String, ByVal ToEmail As String, ByVal FromEmail As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As garleDor.TradeDeskWS.SendBrandedMessageSimpleRequest = New garleDor.TradeDeskWS.SendBrandedMessageSimpleRequest
            inValue.Body = New garleDor.TradeDeskWS.SendBrandedMessageSimpleRequestBody
            inValue.Body.HTMLMessagePart = HTMLMessagePart
            inValue.Body.Subject = Subject
            inValue.Body.ToEmail = ToEmail
            inValue.Body.FromEmail = FromEmail
            ' Routes through the interface to the contract's BeginSendBrandedMessageSimple.
            Return CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).BeginSendBrandedMessageSimple(inValue, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the full response for interface callers.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_EndSendBrandedMessageSimple(ByVal result As System.IAsyncResult) As garleDor.TradeDeskWS.SendBrandedMessageSimpleResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndSendBrandedMessageSimple
            ' Any fault is rethrown here.
            Return MyBase.Channel.EndSendBrandedMessageSimple(result)
        End Function

        ''' <summary>
        ''' Unwraps the Boolean for a call started by either BeginSendBrandedMessageSimple overload.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndSendBrandedMessageSimple(ByVal result As System.IAsyncResult) As Boolean
            Dim retVal As garleDor.TradeDeskWS.SendBrandedMessageSimpleResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).EndSendBrandedMessageSimple(result)
            Return retVal.Body.SendBrandedMessageSimpleResult
        End Function

        ''' <summary>
        ''' The order is HTMLMessagePart 0, Subject 1, ToEmail 2, FromEmail 3. This is not the
        ''' SendTextMessage order, so the two unpackers cannot share code by position.
        ''' </summary>
        Private Function OnBeginSendBrandedMessageSimple(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim HTMLMessagePart As String = CType(inValues(0), String)
            Dim Subject As String = CType(inValues(1), String)
            Dim ToEmail As String = CType(inValues(2), String)
            Dim FromEmail As String = CType(inValues(3), String)
            ' For SendBrandedMessageSimpleAsync("<p>","s","to","from"), slot 2 yields "to" as
            ' ToEmail, not slot 0 as in SendTextMessage.
            Return Me.BeginSendBrandedMessageSimple(HTMLMessagePart, Subject, ToEmail, FromEmail, callback, asyncState)
        End Function

        ''' <summary>
        ''' Boxes the Boolean as the only result.
        ''' </summary>
        Private Function OnEndSendBrandedMessageSimple(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As Boolean = Me.EndSendBrandedMessageSimple(result)
            Return New Object() {retVal}
        End Function

        Private Sub OnSendBrandedMessageSimpleCompleted(ByVal state As Object)
            ' Without a handler, the outcome of SendBrandedMessageSimpleAsync is discarded.
            If (Not (Me.SendBrandedMessageSimpleCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' A new arguments object is built for each completion.
                RaiseEvent SendBrandedMessageSimpleCompleted(Me, New SendBrandedMessageSimpleCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        Public Sub SendBrandedMessageSimpleAsync(ByVal HTMLMessagePart As String, ByVal Subject As String, ByVal ToEmail As String, ByVal FromEmail As String)
            ' Starts the call with Nothing as userState.
            Me.SendBrandedMessageSimpleAsync(HTMLMessagePart, Subject, ToEmail, FromEmail, Nothing)
        End Sub

        Public Sub SendBrandedMessageSimpleAsync(ByVal HTMLMessagePart As String, ByVal Subject As String, ByVal ToEmail As String, ByVal FromEmail As String, ByVal userState As Object)
            ' The delegates are created once and reused on later calls.
            If (Me.onBeginSendBrandedMessageSimpleDelegate Is Nothing) Then
                Me.onBeginSendBrandedMessageSimpleDelegate = AddressOf Me.OnBeginSendBrandedMessageSimple
            End If
            If (Me.onEndSendBrandedMessageSimpleDelegate Is Nothing) Then
                Me.onEndSendBrandedMessageSimpleDelegate = AddressOf Me.OnEndSendBrandedMessageSimple
            End If
            If (Me.onSendBrandedMessageSimpleCompletedDelegate Is Nothing) Then
                Me.onSendBrandedMessageSimpleCompletedDelegate = AddressOf Me.OnSendBrandedMessageSimpleCompleted
            End If
            ' HTMLMessagePart sits at index 0 and ToEmail at index 2 here. SendTextMessageAsync
            ' puts ToEmail at 0. Copying one packing pattern onto the other would send the HTML
            ' body as the recipient.
            MyBase.InvokeAsync(Me.onBeginSendBrandedMessageSimpleDelegate, New Object() {HTMLMessagePart, Subject, ToEmail, FromEmail}, Me.onEndSendBrandedMessageSimpleDelegate, Me.onSendBrandedMessageSimpleCompletedDelegate, userState)
        End Sub

        ''' <summary>
        ''' The contract's RetrieveAndSendCredentials is implemented under this prefixed name, and
        ''' the public name is kept for the UserName overload. Reach this member through the
        ''' interface or by its full name.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_RetrieveAndSendCredentials(ByVal request As garleDor.TradeDeskWS.RetrieveAndSendCredentialsRequest) As garleDor.TradeDeskWS.RetrieveAndSendCredentialsResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.RetrieveAndSendCredentials
            ' The caller's request wrapper is passed to the channel unchanged.
            Return MyBase.Channel.RetrieveAndSendCredentials(request)
        End Function

        ''' <summary>
        ''' Only the user name is sent, and the reply is just a Boolean; any credentials stay on the
        ''' service side.
        ''' </summary>
        Public Function RetrieveAndSendCredentials(ByVal UserName As String) As Boolean
            ' A fresh request is built for each call.
            Dim inValue As garleDor.TradeDeskWS.RetrieveAndSendCredentialsRequest = New garleDor.TradeDeskWS.RetrieveAndSendCredentialsRequest
            inValue.Body = New garleDor.TradeDeskWS.RetrieveAndSendCredentialsRequestBody
            inValue.Body.UserName = UserName
            ' The interface cast reaches TradeDeskWS_TradeDeskWSSoap_RetrieveAndSendCredentials.
            Dim retVal As garleDor.TradeDeskWS.RetrieveAndSendCredentialsResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).RetrieveAndSendCredentials(inValue)
            Return retVal.Body.RetrieveAndSendCredentialsResult
        End Function

        ''' <summary>
        ''' Like the other prefixed members, this is reachable through TradeDeskWSSoap.
        ''' BeginRetrieveAndSendCredentials(UserName, ...) below builds the wrapper and routes here.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_BeginRetrieveAndSendCredentials(ByVal request As garleDor.TradeDeskWS.RetrieveAndSendCredentialsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginRetrieveAndSendCredentials
            Return MyBase.Channel.BeginRetrieveAndSendCredentials(request, callback, asyncState)
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginRetrieveAndSendCredentials(ByVal UserName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As garleDor.TradeDeskWS.RetrieveAndSendCredentialsRequest = New garleDor.TradeDeskWS.RetrieveAndSendCredentialsRequest
            inValue.Body = New garleDor.TradeDeskWS.RetrieveAndSendCredentialsRequestBody
            inValue.Body.UserName = UserName
            ' The interface cast reaches the prefixed Begin member above. callback and asyncState
            ' pass through unchanged.
            Return CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).BeginRetrieveAndSendCredentials(inValue, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the raw response wrapper for interface callers.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_EndRetrieveAndSendCredentials(ByVal result As System.IAsyncResult) As garleDor.TradeDeskWS.RetrieveAndSendCredentialsResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndRetrieveAndSendCredentials
            ' Rethrows any fault from the call tied to result.
            Return MyBase.Channel.EndRetrieveAndSendCredentials(result)
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndRetrieveAndSendCredentials(ByVal result As System.IAsyncResult) As Boolean
            Dim retVal As garleDor.TradeDeskWS.RetrieveAndSendCredentialsResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).EndRetrieveAndSendCredentials(result)
            Return retVal.Body.RetrieveAndSendCredentialsResult
        End Function

        ''' <summary>
        ''' Index 0 is the only entry, holding UserName.
        ''' </summary>
        Private Function OnBeginRetrieveAndSendCredentials(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim UserName As String = CType(inValues(0), String)
            ' Reuses BeginRetrieveAndSendCredentials(String), so both asynchronous paths send the
            ' same request shape.
            Return Me.BeginRetrieveAndSendCredentials(UserName, callback, asyncState)
        End Function

        ''' <summary>
        ''' Boxes the Boolean as the single result.
        ''' </summary>
        Private Function OnEndRetrieveAndSendCredentials(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As Boolean = Me.EndRetrieveAndSendCredentials(result)
            Return New Object() {retVal}
        End Function

        Private Sub OnRetrieveAndSendCredentialsCompleted(ByVal state As Object)
            ' Without a handler, the Boolean and any error are discarded.
            If (Not (Me.RetrieveAndSendCredentialsCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' UserState is copied through unchanged for matching.
                RaiseEvent RetrieveAndSendCredentialsCompleted(Me, New RetrieveAndSendCredentialsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        Public Sub RetrieveAndSendCredentialsAsync(ByVal UserName As String)
            ' Starts the call with no userState.
            Me.RetrieveAndSendCredentialsAsync(UserName, Nothing)
        End Sub

        ''' <summary>
        ''' All RetrieveAndSendCredentialsAsync calls share the one completed event, so use
        ''' userState to tell them apart.
        ''' </summary>
        Public Sub RetrieveAndSendCredentialsAsync(ByVal UserName As String, ByVal userState As Object)
            ' The delegates are created on the first call and then reused.
            If (Me.onBeginRetrieveAndSendCredentialsDelegate Is Nothing) Then
                Me.onBeginRetrieveAndSendCredentialsDelegate = AddressOf Me.OnBeginRetrieveAndSendCredentials
            End If
            If (Me.onEndRetrieveAndSendCredentialsDelegate Is Nothing) Then
                Me.onEndRetrieveAndSendCredentialsDelegate = AddressOf Me.OnEndRetrieveAndSendCredentials
            End If
            If (Me.onRetrieveAndSendCredentialsCompletedDelegate Is Nothing) Then
                Me.onRetrieveAndSendCredentialsCompletedDelegate = AddressOf Me.OnRetrieveAndSendCredentialsCompleted
            End If
            ' For RetrieveAndSendCredentialsAsync("alice"), the array is {"alice"}, and
            ' OnBeginRetrieveAndSendCredentials reads it back from slot 0.
            MyBase.InvokeAsync(Me.onBeginRetrieveAndSendCredentialsDelegate, New Object() {UserName}, Me.onEndRetrieveAndSendCredentialsDelegate, Me.onRetrieveAndSendCredentialsCompletedDelegate, userState)
        End Sub

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function PostData(ByVal request As garleDor.TradeDeskWS.PostDataRequest) As garleDor.TradeDeskWS.PostDataResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.PostData
            ' The request wrapper is sent to the channel unchanged.
            Return MyBase.Channel.PostData(request)
        End Function

        ''' <summary>
        ''' URL and DataToPost are only fields in the SOAP body. The service makes the post, and
        ''' this client never contacts URL itself. The string returned is the service's reply.
        ''' </summary>
        Public Function PostData(ByVal URL As String, ByVal DataToPost As String) As String
            ' Each call builds its own request, so concurrent posts never share fields.
            Dim inValue As garleDor.TradeDeskWS.PostDataRequest = New garleDor.TradeDeskWS.PostDataRequest
            inValue.Body = New garleDor.TradeDeskWS.PostDataRequestBody
            inValue.Body.URL = URL
            inValue.Body.DataToPost = DataToPost
            ' The interface cast reaches the contract's PostData, which takes the request wrapper.
            Dim retVal As garleDor.TradeDeskWS.PostDataResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).PostData(inValue)
            Return retVal.Body.PostDataResult
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginPostData(ByVal request As garleDor.TradeDeskWS.PostDataRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginPostData
            ' Starts the call on the channel with the given callback and asyncState.
            Return MyBase.Channel.BeginPostData(request, callback, asyncState)
        End Function

        ''' <summary>
        ''' Same argument order as PostData: URL, then DataToPost. Read the reply with
        ''' EndPostData(IAsyncResult).
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginPostData(ByVal URL As String, ByVal DataToPost As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As garleDor.TradeDeskWS.PostDataRequest = New garleDor.TradeDeskWS.PostDataRequest
            inValue.Body = New garleDor.TradeDeskWS.PostDataRequestBody
            inValue.Body.URL = URL
            inValue.Body.DataToPost = DataToPost
            ' Routes through the interface to the contract's BeginPostData.
            Return CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).BeginPostData(inValue, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the full response for interface callers.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_EndPostData(ByVal result As System.IAsyncResult) As garleDor.TradeDeskWS.PostDataResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndPostData
            ' Any fault is rethrown here.
            Return MyBase.Channel.EndPostData(result)
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndPostData(ByVal result As System.IAsyncResult) As String
            Dim retVal As garleDor.TradeDeskWS.PostDataResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).EndPostData(result)
            Return retVal.Body.PostDataResult
        End Function

        ''' <summary>
        ''' Reads URL then DataToPost, in the order PostDataAsync packed them.
        ''' </summary>
        Private Function OnBeginPostData(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim URL As String = CType(inValues(0), String)
            Dim DataToPost As String = CType(inValues(1), String)
            ' For PostDataAsync("u","d"), slot 0 gives URL "u" and slot 1 gives DataToPost "d".
            Return Me.BeginPostData(URL, DataToPost, callback, asyncState)
        End Function

        ''' <summary>
        ''' Boxes the String reply as the only result.
        ''' </summary>
        Private Function OnEndPostData(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndPostData(result)
            Return New Object() {retVal}
        End Function

        Private Sub OnPostDataCompleted(ByVal state As Object)
            ' Without a handler, the reply and any error from PostDataAsync are discarded.
            If (Not (Me.PostDataCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' A new arguments object is built for each completion.
                RaiseEvent PostDataCompleted(Me, New PostDataCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        Public Sub PostDataAsync(ByVal URL As String, ByVal DataToPost As String)
            ' Starts the post with Nothing as userState.
            Me.PostDataAsync(URL, DataToPost, Nothing)
        End Sub

        ''' <summary>
        ''' Concurrent PostDataAsync calls all raise PostDataCompleted. Distinguish them with
        ''' userState.
        ''' </summary>
        Public Sub PostDataAsync(ByVal URL As String, ByVal DataToPost As String, ByVal userState As Object)
            ' The delegates are created once per client and reused.
            If (Me.onBeginPostDataDelegate Is Nothing) Then
                Me.onBeginPostDataDelegate = AddressOf Me.OnBeginPostData
            End If
            If (Me.onEndPostDataDelegate Is Nothing) Then
                Me.onEndPostDataDelegate = AddressOf Me.OnEndPostData
            End If
            If (Me.onPostDataCompletedDelegate Is Nothing) Then
                Me.onPostDataCompletedDelegate = AddressOf Me.OnPostDataCompleted
            End If
            ' URL is index 0 and DataToPost is index 1. Both are strings, so reversing them would
            ' still send a request, with the two fields exchanged.
            MyBase.InvokeAsync(Me.onBeginPostDataDelegate, New Object() {URL, DataToPost}, Me.onEndPostDataDelegate, Me.onPostDataCompletedDelegate, userState)
        End Sub

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function PostAuthorizedData(ByVal request As garleDor.TradeDeskWS.PostAuthorizedDataRequest) As garleDor.TradeDeskWS.PostAuthorizedDataResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.PostAuthorizedData
            ' The caller's request is sent to the channel unchanged.
            Return MyBase.Channel.PostAuthorizedData(request)
        End Function

        ''' <summary>
        ''' authorzationHeader travels as a body field of this SOAP call. It is not added as an HTTP
        ''' header on the client's own request.
        ''' </summary>
        Public Function PostAuthorizedData(ByVal URL As String, ByVal DataToPost As String, ByVal authorzationHeader As String) As String
            ' A new request is built for each call, so the header string of one call never appears
            ' in another.
            Dim inValue As garleDor.TradeDeskWS.PostAuthorizedDataRequest = New garleDor.TradeDeskWS.PostAuthorizedDataRequest
            inValue.Body = New garleDor.TradeDeskWS.PostAuthorizedDataRequestBody
            inValue.Body.URL = URL
            inValue.Body.DataToPost = DataToPost
            ' The field name is used as it stands on the body type. Renaming it here alone would
            ' not compile against that type.
            inValue.Body.authorzationHeader = authorzationHeader
            ' The interface cast reaches the contract overload that takes the request wrapper.
            Dim retVal As garleDor.TradeDeskWS.PostAuthorizedDataResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).PostAuthorizedData(inValue)
            Return retVal.Body.PostAuthorizedDataResult
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginPostAuthorizedData(ByVal request As garleDor.TradeDeskWS.PostAuthorizedDataRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements garleDor.TradeDeskWS.TradeDeskWSSoap.BeginPostAuthorizedData
            ' Starts the call on the channel with the caller's callback and asyncState.
            Return MyBase.Channel.BeginPostAuthorizedData(request, callback, asyncState)
        End Function

        ''' <summary>
        ''' Same three-string order as PostAuthorizedData. Pair it with
        ''' EndPostAuthorizedData(IAsyncResult).
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function BeginPostAuthorizedData(ByVal URL As String, ByVal DataToPost As String, ByVal authorzationHeader As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As garleDor.TradeDeskWS.PostAuthorizedDataRequest = New garleDor.TradeDeskWS.PostAuthorizedDataRequest
            inValue.Body = New garleDor.TradeDeskWS.PostAuthorizedDataRequestBody
            inValue.Body.URL = URL
            inValue.Body.DataToPost = DataToPost
            inValue.Body.authorzationHeader = authorzationHeader
            ' Routes through the interface to the contract's BeginPostAuthorizedData.
            Return CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).BeginPostAuthorizedData(inValue, callback, asyncState)
        End Function

        ''' <summary>
        ''' Returns the raw response wrapper for interface callers.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function TradeDeskWS_TradeDeskWSSoap_EndPostAuthorizedData(ByVal result As System.IAsyncResult) As garleDor.TradeDeskWS.PostAuthorizedDataResponse Implements garleDor.TradeDeskWS.TradeDeskWSSoap.EndPostAuthorizedData
            ' Rethrows any fault from the call.
            Return MyBase.Channel.EndPostAuthorizedData(result)
        End Function

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
        Public Function EndPostAuthorizedData(ByVal result As System.IAsyncResult) As String
            Dim retVal As garleDor.TradeDeskWS.PostAuthorizedDataResponse = CType(Me,garleDor.TradeDeskWS.TradeDeskWSSoap).EndPostAuthorizedData(result)
            Return retVal.Body.PostAuthorizedDataResult
        End Function

        ''' <summary>
        ''' The header string is read from index 2, after URL and DataToPost.
        ''' </summary>
        Private Function OnBeginPostAuthorizedData(ByVal inValues As Object(), ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim URL As String = CType(inValues(0), String)
            Dim DataToPost As String = CType(inValues(1), String)
            Dim authorzationHeader As String = CType(inValues(2), String)
            ' For PostAuthorizedDataAsync("u","d","h"), slots 0, 1 and 2 yield "u", "d" and "h",
            ' in the order the Begin overload expects.
            Return Me.BeginPostAuthorizedData(URL, DataToPost, authorzationHeader, callback, asyncState)
        End Function

        ''' <summary>
        ''' Boxes the String reply as the single result.
        ''' </summary>
        Private Function OnEndPostAuthorizedData(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndPostAuthorizedData(result)
            Return New Object() {retVal}
        End Function

        Private Sub OnPostAuthorizedDataCompleted(ByVal state As Object)
            ' Without a handler, the reply and any failure are discarded.
            If (Not (Me.PostAuthorizedDataCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state, System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                ' Each completion gets its own arguments object, with UserState copied through.
                RaiseEvent PostAuthorizedDataCompleted(Me, New PostAuthorizedDataCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub

        Public Sub PostAuthorizedDataAsync(ByVal URL As String, ByVal DataToPost As String, ByVal authorzationHeader As String)
            ' Starts the call with no userState.
            Me.PostAuthorizedDataAsync(URL, DataToPost, authorzationHeader, Nothing)
        End Sub

        ''' <summary>
        ''' PostAuthorizedDataCompleted is shared by every call started here, so pass userState to
        ''' tell the replies apart.
        ''' </summary>
        Public Sub PostAuthorizedDataAsync(ByVal URL As String, ByVal DataToPost As String, ByVal authorzationHeader As String, ByVal userState As Object)
            ' The delegates are created on the first call and reused afterwards.
            If (Me.onBeginPostAuthorizedDataDelegate Is Nothing) Then
                Me.onBeginPostAuthorizedDataDelegate = AddressOf Me.OnBeginPostAuthorizedData
            End If
            If (Me.onEndPostAuthorizedDataDelegate Is Nothing) Then
                Me.onEndPostAuthorizedDataDelegate = AddressOf Me.OnEndPostAuthorizedData
            End If
            If (Me.onPostAuthorizedDataCompletedDelegate Is Nothing) Then
                Me.onPostAuthorizedDataCompletedDelegate = AddressOf Me.OnPostAuthorizedDataCompleted
            End If
            ' The header is index 2, after URL 0 and DataToPost 1. OnBeginPostAuthorizedData reads
            ' the same positions.
            MyBase.InvokeAsync(Me.onBeginPostAuthorizedDataDelegate, New Object() {URL, DataToPost, authorzationHeader}, Me.onEndPostAuthorizedDataDelegate, Me.onPostAuthorizedDataCompletedDelegate, userState)
        End Sub
    End Class


End Namespace
