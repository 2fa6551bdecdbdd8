Namespace TradeDeskWS
    
    ''' <summary>
    ''' Inherits ClientBase for channel creation and lifetime (open, close, abort) and implements
    ''' the contract itself. The members marked Implements satisfy TradeDeskWSSoap, while the
    ''' unmarked overloads offer flat string, Long or Boolean signatures that build and unwrap the
    ''' message types. DebuggerStepThrough makes the debugger step over all of these members.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class TradeDeskWSSoapClient
        Inherits System.ServiceModel.ClientBase(Of TradeDeskWS.TradeDeskWSSoap)
        Implements TradeDeskWSSoap
        
        ''' <summary>
        ''' Each of the twelve operations owns three delegate fields: a BeginOperationDelegate, an
        ''' EndOperationDelegate and a SendOrPostCallback. They start as Nothing and are filled on
        ''' the first XxxAsync call for that operation. Later calls on the same client reuse them,
        ''' so repeated async calls do not allocate new delegates.
        ''' </summary>
        Private onBeginNotifyUserAliveDelegate As BeginOperationDelegate
        
        ''' <summary>
        ''' Turns the IAsyncResult from the begin step into the object array that ClientBase keeps
        ''' as the call's Results. For NotifyUserAlive this is OnEndNotifyUserAlive, which boxes one
        ''' Boolean.
        ''' </summary>
        Private onEndNotifyUserAliveDelegate As EndOperationDelegate
        
        ''' <summary>
        ''' Runs after the operation finishes and receives the base class's
        ''' InvokeAsyncCompletedEventArgs as its state object. ClientBase posts it through the
        ''' SynchronizationContext captured when InvokeAsync started, so under a UI context the
        ''' Completed event fires on the UI thread.
        ''' </summary>
        Private onNotifyUserAliveCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginLogOutDelegate As BeginOperationDelegate
        
        Private onEndLogOutDelegate As EndOperationDelegate
        
        Private onLogOutCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The GetCurrentVerion trio serves an operation with no arguments, as do the
        ''' GetCurrentVersionWPF and GetInstallInstructionsWPF trios, so its begin delegate never
        ''' reads the object array it is given.
        ''' </summary>
        Private onBeginGetCurrentVerionDelegate As BeginOperationDelegate
        
        Private onEndGetCurrentVerionDelegate As EndOperationDelegate
        
        Private onGetCurrentVerionCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginGetCurrentVersionWPFDelegate As BeginOperationDelegate
        
        Private onEndGetCurrentVersionWPFDelegate As EndOperationDelegate
        
        Private onGetCurrentVersionWPFCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginGetInstallInstructionsWPFDelegate As BeginOperationDelegate
        
        Private onEndGetInstallInstructionsWPFDelegate As EndOperationDelegate
        
        Private onGetInstallInstructionsWPFCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The UserIsValid and UserIsValidWithVersion trios carry four and five strings through the
        ''' object array. The order in which each XxxAsync method builds that array must match the
        ''' indexes its OnBegin method reads.
        ''' </summary>
        Private onBeginUserIsValidDelegate As BeginOperationDelegate
        
        Private onEndUserIsValidDelegate As EndOperationDelegate
        
        Private onUserIsValidCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginUserIsValidWithVersionDelegate As BeginOperationDelegate
        
        Private onEndUserIsValidWithVersionDelegate As EndOperationDelegate
        
        Private onUserIsValidWithVersionCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginSendTextMessageDelegate As BeginOperationDelegate
        
        Private onEndSendTextMessageDelegate As EndOperationDelegate
        
        Private onSendTextMessageCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginSendBrandedMessageSimpleDelegate As BeginOperationDelegate
        
        Private onEndSendBrandedMessageSimpleDelegate As EndOperationDelegate
        
        Private onSendBrandedMessageSimpleCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginRetrieveAndSendCredentialsDelegate As BeginOperationDelegate
        
        Private onEndRetrieveAndSendCredentialsDelegate As EndOperationDelegate
        
        Private onRetrieveAndSendCredentialsCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginPostDataDelegate As BeginOperationDelegate
        
        Private onEndPostDataDelegate As EndOperationDelegate
        
        Private onPostDataCompletedDelegate As System.Threading.SendOrPostCallback
        
        Private onBeginPostAuthorizedDataDelegate As BeginOperationDelegate
        
        Private onEndPostAuthorizedDataDelegate As EndOperationDelegate
        
        Private onPostAuthorizedDataCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Uses the single client endpoint for this contract found in the application
        ''' configuration; ClientBase raises an error if it cannot pick exactly one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects a named endpoint element from configuration, which is needed when the
        ''' configuration lists several endpoints for TradeDeskWSSoap.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes binding and behaviors from the named configuration element but replaces its
        ''' address with the given string, so one configuration can point at a different server.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload but takes a prebuilt EndpointAddress, which can also carry
        ''' identity and address headers.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Builds the client without reading configuration at all, so the caller must supply both
        ''' binding and address.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Raised by OnNotifyUserAliveCompleted after NotifyUserAliveAsync finishes. Attach
        ''' handlers before starting the call: when the handler list is empty at completion, the
        ''' result and any error are dropped silently.
        ''' </summary>
        Public Event NotifyUserAliveCompleted As System.EventHandler(Of NotifyUserAliveCompletedEventArgs)
        
        Public Event LogOutCompleted As System.EventHandler(Of LogOutCompletedEventArgs)
        
        Public Event GetCurrentVerionCompleted As System.EventHandler(Of GetCurrentVerionCompletedEventArgs)
        
        Public Event GetCurrentVersionWPFCompleted As System.EventHandler(Of GetCurrentVersionWPFCompletedEventArgs)
        
        Public Event GetInstallInstructionsWPFCompleted As System.EventHandler(Of GetInstallInstructionsWPFCompletedEventArgs)
        
        Public Event UserIsValidCompleted As System.EventHandler(Of UserIsValidCompletedEventArgs)
        
        Public Event UserIsValidWithVersionCompleted As System.EventHandler(Of UserIsValidWithVersionCompletedEventArgs)
        
        ''' <summary>
        ''' Every Completed event below is raised with this client as sender, so one handler can
        ''' serve several clients and tell calls apart by sender or by the UserState it passed in.
        ''' </summary>
        Public Event SendTextMessageCompleted As System.EventHandler(Of SendTextMessageCompletedEventArgs)
        
        Public Event SendBrandedMessageSimpleCompleted As System.EventHandler(Of SendBrandedMessageSimpleCompletedEventArgs)
        
        Public Event RetrieveAndSendCredentialsCompleted As System.EventHandler(Of RetrieveAndSendCredentialsCompletedEventArgs)
        
        Public Event PostDataCompleted As System.EventHandler(Of PostDataCompletedEventArgs)
        
        Public Event PostAuthorizedDataCompleted As System.EventHandler(Of PostAuthorizedDataCompletedEventArgs)
        
        ''' <summary>
        ''' Calls the contract directly with plain Long and Boolean types, so there is no request or
        ''' response wrapper to build or unwrap. Faults and communication failures from the channel
        ''' reach the caller here as exceptions.
        ''' </summary>
        Public Function NotifyUserAlive(ByVal e As Long) As Boolean Implements TradeDeskWSSoap.NotifyUserAlive
            Return MyBase.Channel.NotifyUserAlive(e)
        End Function
        
        ''' <summary>
        ''' Starts the call and returns at once. Pass the returned IAsyncResult to
        ''' EndNotifyUserAlive on this same client; that call blocks if the reply has not yet
        ''' arrived.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginNotifyUserAlive(ByVal e As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginNotifyUserAlive
            Return MyBase.Channel.BeginNotifyUserAlive(e, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Completes a call started by BeginNotifyUserAlive and yields its Boolean. Any exception
        ''' from the remote call is thrown here rather than at the begin step.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndNotifyUserAlive(ByVal result As System.IAsyncResult) As Boolean Implements TradeDeskWSSoap.EndNotifyUserAlive
            Return MyBase.Channel.EndNotifyUserAlive(result)
        End Function
        
        ''' <summary>
        ''' Adapter that InvokeAsync calls with the array built by NotifyUserAliveAsync. Element 0
        ''' holds the boxed Long, and CType unboxes it before the typed begin method runs. Example:
        ''' NotifyUserAliveAsync(42) builds {42}, so e becomes 42 here.
        ''' </summary>
        Private Function OnBeginNotifyUserAlive(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim e As Long = CType(inValues(0),Long)
            Return Me.BeginNotifyUserAlive(e, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Adapter for the end step: takes the Boolean from EndNotifyUserAlive and wraps it in a
        ''' one-element array. ClientBase hands that array to the completion callback as Results, so
        ''' element 0 carries the answer.
        ''' </summary>
        Private Function OnEndNotifyUserAlive(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As Boolean = Me.EndNotifyUserAlive(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Completion callback posted by ClientBase. Checking the hidden
        ''' NotifyUserAliveCompletedEvent field skips the work when nobody subscribed. Otherwise it
        ''' casts the state to the base completion arguments and copies Results, Error, Cancelled
        ''' and UserState into the typed arguments. A failed call therefore arrives with Error set
        ''' instead of being thrown.
        ''' </summary>
        Private Sub OnNotifyUserAliveCompleted(ByVal state As Object)
            If (Not (Me.NotifyUserAliveCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent NotifyUserAliveCompleted(Me, New NotifyUserAliveCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shortcut that passes Nothing as userState; handlers then cannot tell overlapping
        ''' NotifyUserAlive calls apart by UserState.
        ''' </summary>
        Public Sub NotifyUserAliveAsync(ByVal e As Long)
            Me.NotifyUserAliveAsync(e, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based entry point that returns before the server replies. The three If blocks fill
        ''' the cached delegates on first use. InvokeAsync then runs OnBeginNotifyUserAlive with
        ''' {e}, OnEndNotifyUserAlive when the reply arrives, and OnNotifyUserAliveCompleted through
        ''' the captured context. userState comes back unchanged as UserState.
        ''' </summary>
        Public Sub NotifyUserAliveAsync(ByVal e As Long, ByVal userState As Object)
            If (Me.onBeginNotifyUserAliveDelegate Is Nothing) Then
                Me.onBeginNotifyUserAliveDelegate = AddressOf Me.OnBeginNotifyUserAlive
            End If
            If (Me.onEndNotifyUserAliveDelegate Is Nothing) Then
                Me.onEndNotifyUserAliveDelegate = AddressOf Me.OnEndNotifyUserAlive
            End If
            If (Me.onNotifyUserAliveCompletedDelegate Is Nothing) Then
                Me.onNotifyUserAliveCompletedDelegate = AddressOf Me.OnNotifyUserAliveCompleted
            End If
            ' The object array is the only route for arguments into OnBeginNotifyUserAlive, so its
            ' element order is an agreement with that method's indexes.
            MyBase.InvokeAsync(Me.onBeginNotifyUserAliveDelegate, New Object() {e}, Me.onEndNotifyUserAliveDelegate, Me.onNotifyUserAliveCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Implements the contract's LogOut with the full request and response messages and
        ''' forwards them to the channel untouched. The string-based LogOut overload below reaches
        ''' this member through the interface cast.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_LogOut(ByVal request As LogOutRequest) As LogOutResponse Implements TradeDeskWSSoap.LogOut
            Return MyBase.Channel.LogOut(request)
        End Function
        
        ''' <summary>
        ''' Builds a LogOutRequest with a fresh body, stores e in it, sends it and returns
        ''' LogOutResult from the response body. The cast to TradeDeskWSSoap selects the Implements
        ''' member rather than this overload. The response body is read directly, so the reply is
        ''' expected to carry one.
        ''' </summary>
        Public Function LogOut(ByVal e As String) As Boolean
            Dim inValue As LogOutRequest = New LogOutRequest()
            inValue.Body = New LogOutRequestBody()
            inValue.Body.e = e
            Dim retVal As LogOutResponse = CType(Me,TradeDeskWSSoap).LogOut(inValue)
            Return retVal.Body.LogOutResult
        End Function
        
        ''' <summary>
        ''' Message-level begin step forwarded straight to the channel. Either end method can finish
        ''' it, because both reach Channel.EndLogOut.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_BeginLogOut(ByVal request As LogOutRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginLogOut
            Return MyBase.Channel.BeginLogOut(request, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Builds the same request as LogOut(String) and starts it without waiting. Finish the
        ''' returned IAsyncResult with EndLogOut, which unwraps the Boolean.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginLogOut(ByVal e As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As LogOutRequest = New LogOutRequest()
            inValue.Body = New LogOutRequestBody()
            inValue.Body.e = e
            Return CType(Me,TradeDeskWSSoap).BeginLogOut(inValue, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Message-level end step that returns the whole LogOutResponse instead of only its result
        ''' field.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_EndLogOut(ByVal result As System.IAsyncResult) As LogOutResponse Implements TradeDeskWSSoap.EndLogOut
            Return MyBase.Channel.EndLogOut(result)
        End Function
        
        ''' <summary>
        ''' Finishes a LogOut call through the interface end method and returns only LogOutResult.
        ''' Remote exceptions are thrown here.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndLogOut(ByVal result As System.IAsyncResult) As Boolean
            Dim retVal As LogOutResponse = CType(Me,TradeDeskWSSoap).EndLogOut(result)
            Return retVal.Body.LogOutResult
        End Function
        
        ''' <summary>
        ''' InvokeAsync adapter: reads element 0 as the string argument and starts the call through
        ''' BeginLogOut. A Nothing element stays Nothing after CType and goes into the request body
        ''' as is.
        ''' </summary>
        Private Function OnBeginLogOut(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim e As String = CType(inValues(0),String)
            Return Me.BeginLogOut(e, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Boxes the Boolean from EndLogOut into a one-element array that ClientBase carries as
        ''' Results.
        ''' </summary>
        Private Function OnEndLogOut(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As Boolean = Me.EndLogOut(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Raises LogOutCompleted only when a handler is attached, copying the four base completion
        ''' values into LogOutCompletedEventArgs.
        ''' </summary>
        Private Sub OnLogOutCompleted(ByVal state As Object)
            If (Not (Me.LogOutCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent LogOutCompleted(Me, New LogOutCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Starts LogOut without a userState, so UserState on the event arguments will be Nothing.
        ''' </summary>
        Public Sub LogOutAsync(ByVal e As String)
            Me.LogOutAsync(e, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the three LogOut delegates on first use and queues the call. The method returns
        ''' immediately, and the outcome, including any error, reaches the caller only through
        ''' LogOutCompleted.
        ''' </summary>
        Public Sub LogOutAsync(ByVal e As String, ByVal userState As Object)
            If (Me.onBeginLogOutDelegate Is Nothing) Then
                Me.onBeginLogOutDelegate = AddressOf Me.OnBeginLogOut
            End If
            If (Me.onEndLogOutDelegate Is Nothing) Then
                Me.onEndLogOutDelegate = AddressOf Me.OnEndLogOut
            End If
            If (Me.onLogOutCompletedDelegate Is Nothing) Then
                Me.onLogOutCompletedDelegate = AddressOf Me.OnLogOutCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginLogOutDelegate, New Object() {e}, Me.onEndLogOutDelegate, Me.onLogOutCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Message-level GetCurrentVerion forwarded to the channel. It shares its name with the
        ''' parameterless overload below, which differs only in its arguments.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function GetCurrentVerion(ByVal request As GetCurrentVerionRequest) As GetCurrentVerionResponse Implements TradeDeskWSSoap.GetCurrentVerion
            Return MyBase.Channel.GetCurrentVerion(request)
        End Function
        
        ''' <summary>
        ''' Sends a request whose body has no fields set, since the operation takes no input, and
        ''' returns the string placed in GetCurrentVerionResult.
        ''' </summary>
        Public Function GetCurrentVerion() As String
            Dim inValue As GetCurrentVerionRequest = New GetCurrentVerionRequest()
            inValue.Body = New GetCurrentVerionRequestBody()
            Dim retVal As GetCurrentVerionResponse = CType(Me,TradeDeskWSSoap).GetCurrentVerion(inValue)
            Return retVal.Body.GetCurrentVerionResult
        End Function
        
        ''' <summary>
        ''' Message-level begin step forwarded directly to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginGetCurrentVerion(ByVal request As GetCurrentVerionRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginGetCurrentVerion
            Return MyBase.Channel.BeginGetCurrentVerion(request, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Builds the same empty request as the blocking overload and starts the call. Finish it
        ''' with EndGetCurrentVerion to get the string.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginGetCurrentVerion(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As GetCurrentVerionRequest = New GetCurrentVerionRequest()
            inValue.Body = New GetCurrentVerionRequestBody()
            Return CType(Me,TradeDeskWSSoap).BeginGetCurrentVerion(inValue, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Message-level end step that yields the whole GetCurrentVerionResponse.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_EndGetCurrentVerion(ByVal result As System.IAsyncResult) As GetCurrentVerionResponse Implements TradeDeskWSSoap.EndGetCurrentVerion
            Return MyBase.Channel.EndGetCurrentVerion(result)
        End Function
        
        ''' <summary>
        ''' Finishes the call through the interface end method and returns GetCurrentVerionResult;
        ''' remote failures are thrown here.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndGetCurrentVerion(ByVal result As System.IAsyncResult) As String
            Dim retVal As GetCurrentVerionResponse = CType(Me,TradeDeskWSSoap).EndGetCurrentVerion(result)
            Return retVal.Body.GetCurrentVerionResult
        End Function
        
        ''' <summary>
        ''' InvokeAsync adapter for an operation without inputs. inValues is Nothing here, because
        ''' GetCurrentVerionAsync passes Nothing, and it is never read.
        ''' </summary>
        Private Function OnBeginGetCurrentVerion(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginGetCurrentVerion(callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Boxes the string result; a Nothing result becomes a Nothing element in the one-element
        ''' array.
        ''' </summary>
        Private Function OnEndGetCurrentVerion(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndGetCurrentVerion(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Raises GetCurrentVerionCompleted with the copied completion values when at least one
        ''' handler is attached.
        ''' </summary>
        Private Sub OnGetCurrentVerionCompleted(ByVal state As Object)
            If (Not (Me.GetCurrentVerionCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent GetCurrentVerionCompleted(Me, New GetCurrentVerionCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Starts the call with Nothing as userState.
        ''' </summary>
        Public Sub GetCurrentVerionAsync()
            Me.GetCurrentVerionAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy delegate setup as the other XxxAsync methods, but passes Nothing in place of
        ''' an argument array because OnBeginGetCurrentVerion takes nothing from it. Giving this
        ''' operation an input would mean building an array here and reading it there.
        ''' </summary>
        Public Sub GetCurrentVerionAsync(ByVal userState As Object)
            If (Me.onBeginGetCurrentVerionDelegate Is Nothing) Then
                Me.onBeginGetCurrentVerionDelegate = AddressOf Me.OnBeginGetCurrentVerion
            End If
            If (Me.onEndGetCurrentVerionDelegate Is Nothing) Then
                Me.onEndGetCurrentVerionDelegate = AddressOf Me.OnEndGetCurrentVerion
            End If
            If (Me.onGetCurrentVerionCompletedDelegate Is Nothing) Then
                Me.onGetCurrentVerionCompletedDelegate = AddressOf Me.OnGetCurrentVerionCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginGetCurrentVerionDelegate, Nothing, Me.onEndGetCurrentVerionDelegate, Me.onGetCurrentVerionCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Message-level GetCurrentVersionWPF forwarded to the channel untouched.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function GetCurrentVersionWPF(ByVal request As GetCurrentVersionWPFRequest) As GetCurrentVersionWPFResponse Implements TradeDeskWSSoap.GetCurrentVersionWPF
            Return MyBase.Channel.GetCurrentVersionWPF(request)
        End Function
        
        ''' <summary>
        ''' Same shape as GetCurrentVerion: a request with an empty body goes out and
        ''' GetCurrentVersionWPFResult comes back as a string.
        ''' </summary>
        Public Function GetCurrentVersionWPF() As String
            Dim inValue As GetCurrentVersionWPFRequest = New GetCurrentVersionWPFRequest()
            inValue.Body = New GetCurrentVersionWPFRequestBody()
            Dim retVal As GetCurrentVersionWPFResponse = CType(Me,TradeDeskWSSoap).GetCurrentVersionWPF(inValue)
            Return retVal.Body.GetCurrentVersionWPFResult
        End Function
        
        ''' <summary>
        ''' Message-level begin step passed directly to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginGetCurrentVersionWPF(ByVal request As GetCurrentVersionWPFRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginGetCurrentVersionWPF
            Return MyBase.Channel.BeginGetCurrentVersionWPF(request, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Builds the empty request and starts it; EndGetCurrentVersionWPF finishes it.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginGetCurrentVersionWPF(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As GetCurrentVersionWPFRequest = New GetCurrentVersionWPFRequest()
            inValue.Body = New GetCurrentVersionWPFRequestBody()
            Return CType(Me,TradeDeskWSSoap).BeginGetCurrentVersionWPF(inValue, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Message-level end step returning the full GetCurrentVersionWPFResponse.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_EndGetCurrentVersionWPF(ByVal result As System.IAsyncResult) As GetCurrentVersionWPFResponse Implements TradeDeskWSSoap.EndGetCurrentVersionWPF
            Return MyBase.Channel.EndGetCurrentVersionWPF(result)
        End Function
        
        ''' <summary>
        ''' Unwraps GetCurrentVersionWPFResult after the interface end method returns; remote
        ''' exceptions surface here.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndGetCurrentVersionWPF(ByVal result As System.IAsyncResult) As String
            Dim retVal As GetCurrentVersionWPFResponse = CType(Me,TradeDeskWSSoap).EndGetCurrentVersionWPF(result)
            Return retVal.Body.GetCurrentVersionWPFResult
        End Function
        
        ''' <summary>
        ''' Ignores inValues, which is Nothing for this operation, and starts the call through the
        ''' parameterless begin overload.
        ''' </summary>
        Private Function OnBeginGetCurrentVersionWPF(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginGetCurrentVersionWPF(callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Wraps the returned string in the one-element array that ClientBase delivers as Results.
        ''' </summary>
        Private Function OnEndGetCurrentVersionWPF(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndGetCurrentVersionWPF(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Raises GetCurrentVersionWPFCompleted when handlers exist; if none are attached the
        ''' result is discarded.
        ''' </summary>
        Private Sub OnGetCurrentVersionWPFCompleted(ByVal state As Object)
            If (Not (Me.GetCurrentVersionWPFCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent GetCurrentVersionWPFCompleted(Me, New GetCurrentVersionWPFCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Starts the call without a userState.
        ''' </summary>
        Public Sub GetCurrentVersionWPFAsync()
            Me.GetCurrentVersionWPFAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the three delegates on first use and queues the call with no argument array. The
        ''' result arrives only through GetCurrentVersionWPFCompleted.
        ''' </summary>
        Public Sub GetCurrentVersionWPFAsync(ByVal userState As Object)
            If (Me.onBeginGetCurrentVersionWPFDelegate Is Nothing) Then
                Me.onBeginGetCurrentVersionWPFDelegate = AddressOf Me.OnBeginGetCurrentVersionWPF
            End If
            If (Me.onEndGetCurrentVersionWPFDelegate Is Nothing) Then
                Me.onEndGetCurrentVersionWPFDelegate = AddressOf Me.OnEndGetCurrentVersionWPF
            End If
            If (Me.onGetCurrentVersionWPFCompletedDelegate Is Nothing) Then
                Me.onGetCurrentVersionWPFCompletedDelegate = AddressOf Me.OnGetCurrentVersionWPFCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginGetCurrentVersionWPFDelegate, Nothing, Me.onEndGetCurrentVersionWPFDelegate, Me.onGetCurrentVersionWPFCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Message-level GetInstallInstructionsWPF forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function GetInstallInstructionsWPF(ByVal request As GetInstallInstructionsWPFRequest) As GetInstallInstructionsWPFResponse Implements TradeDeskWSSoap.GetInstallInstructionsWPF
            Return MyBase.Channel.GetInstallInstructionsWPF(request)
        End Function
        
        ''' <summary>
        ''' Sends a request with an empty body and returns the string in
        ''' GetInstallInstructionsWPFResult.
        ''' </summary>
        Public Function GetInstallInstructionsWPF() As String
            Dim inValue As GetInstallInstructionsWPFRequest = New GetInstallInstructionsWPFRequest()
            inValue.Body = New GetInstallInstructionsWPFRequestBody()
            Dim retVal As GetInstallInstructionsWPFResponse = CType(Me,TradeDeskWSSoap).GetInstallInstructionsWPF(inValue)
            Return retVal.Body.GetInstallInstructionsWPFResult
        End Function
        
        ''' <summary>
        ''' Message-level begin step forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginGetInstallInstructionsWPF(ByVal request As GetInstallInstructionsWPFRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginGetInstallInstructionsWPF
            Return MyBase.Channel.BeginGetInstallInstructionsWPF(request, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Builds the empty request and starts the call; pair it with EndGetInstallInstructionsWPF
        ''' on the same client.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginGetInstallInstructionsWPF(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As GetInstallInstructionsWPFRequest = New GetInstallInstructionsWPFRequest()
            inValue.Body = New GetInstallInstructionsWPFRequestBody()
            Return CType(Me,TradeDeskWSSoap).BeginGetInstallInstructionsWPF(inValue, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Message-level end step returning the full response message.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_EndGetInstallInstructionsWPF(ByVal result As System.IAsyncResult) As GetInstallInstructionsWPFResponse Implements TradeDeskWSSoap.EndGetInstallInstructionsWPF
            Return MyBase.Channel.EndGetInstallInstructionsWPF(result)
        End Function
        
        ''' <summary>
        ''' Returns GetInstallInstructionsWPFResult from the completed call; remote errors are
        ''' thrown here.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndGetInstallInstructionsWPF(ByVal result As System.IAsyncResult) As String
            Dim retVal As GetInstallInstructionsWPFResponse = CType(Me,TradeDeskWSSoap).EndGetInstallInstructionsWPF(result)
            Return retVal.Body.GetInstallInstructionsWPFResult
        End Function
        
        ''' <summary>
        ''' Adapter that ignores inValues, which the Async method passes as Nothing, and begins the
        ''' parameterless call.
        ''' </summary>
        Private Function OnBeginGetInstallInstructionsWPF(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginGetInstallInstructionsWPF(callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Boxes the string result for ClientBase to carry as Results.
        ''' </summary>
        Private Function OnEndGetInstallInstructionsWPF(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndGetInstallInstructionsWPF(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Raises GetInstallInstructionsWPFCompleted with Results, Error, Cancelled and UserState
        ''' copied over, provided a handler is attached.
        ''' </summary>
        Private Sub OnGetInstallInstructionsWPFCompleted(ByVal state As Object)
            If (Not (Me.GetInstallInstructionsWPFCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent GetInstallInstructionsWPFCompleted(Me, New GetInstallInstructionsWPFCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Starts the call with Nothing as userState.
        ''' </summary>
        Public Sub GetInstallInstructionsWPFAsync()
            Me.GetInstallInstructionsWPFAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the three delegates once per client and queues the call without arguments. The
        ''' method returns at once and completion is reported only by the event.
        ''' </summary>
        Public Sub GetInstallInstructionsWPFAsync(ByVal userState As Object)
            If (Me.onBeginGetInstallInstructionsWPFDelegate Is Nothing) Then
                Me.onBeginGetInstallInstructionsWPFDelegate = AddressOf Me.OnBeginGetInstallInstructionsWPF
            End If
            If (Me.onEndGetInstallInstructionsWPFDelegate Is Nothing) Then
                Me.onEndGetInstallInstructionsWPFDelegate = AddressOf Me.OnEndGetInstallInstructionsWPF
            End If
            If (Me.onGetInstallInstructionsWPFCompletedDelegate Is Nothing) Then
                Me.onGetInstallInstructionsWPFCompletedDelegate = AddressOf Me.OnGetInstallInstructionsWPFCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginGetInstallInstructionsWPFDelegate, Nothing, Me.onEndGetInstallInstructionsWPFDelegate, Me.onGetInstallInstructionsWPFCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Message-level UserIsValid forwarded untouched to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function UserIsValid(ByVal request As UserIsValidRequest) As UserIsValidResponse Implements TradeDeskWSSoap.UserIsValid
            Return MyBase.Channel.UserIsValid(request)
        End Function
        
        ''' <summary>
        ''' Copies the four strings into a new UserIsValidRequestBody field by field, sends it and
        ''' returns the string the service puts in UserIsValidResult. The client does not interpret
        ''' that string. Each argument lands in the field of the same name, so passing MACID and
        ''' NewMACID in the wrong order compiles but sends swapped values.
        ''' </summary>
        Public Function UserIsValid(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String) As String
            Dim inValue As UserIsValidRequest = New UserIsValidRequest()
            inValue.Body = New UserIsValidRequestBody()
            inValue.Body.UserName = UserName
            inValue.Body.Password = Password
            inValue.Body.MACID = MACID
            inValue.Body.NewMACID = NewMACID
            Dim retVal As UserIsValidResponse = CType(Me,TradeDeskWSSoap).UserIsValid(inValue)
            Return retVal.Body.UserIsValidResult
        End Function
        
        ''' <summary>
        ''' Message-level begin step forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginUserIsValid(ByVal request As UserIsValidRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginUserIsValid
            Return MyBase.Channel.BeginUserIsValid(request, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Builds the same four-field request as the blocking overload and starts it;
        ''' EndUserIsValid returns the string result.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginUserIsValid(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As UserIsValidRequest = New UserIsValidRequest()
            inValue.Body = New UserIsValidRequestBody()
            inValue.Body.UserName = UserName
            inValue.Body.Password = Password
            inValue.Body.MACID = MACID
            inValue.Body.NewMACID = NewMACID
            Return CType(Me,TradeDeskWSSoap).BeginUserIsValid(inValue, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Message-level end step returning the full UserIsValidResponse.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_EndUserIsValid(ByVal result As System.IAsyncResult) As UserIsValidResponse Implements TradeDeskWSSoap.EndUserIsValid
            Return MyBase.Channel.EndUserIsValid(result)
        End Function
        
        ''' <summary>
        ''' Finishes the call through the interface end method and returns UserIsValidResult; remote
        ''' exceptions are raised here.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndUserIsValid(ByVal result As System.IAsyncResult) As String
            Dim retVal As UserIsValidResponse = CType(Me,TradeDeskWSSoap).EndUserIsValid(result)
            Return retVal.Body.UserIsValidResult
        End Function
        
        ''' <summary>
        ''' Unpacks the array built by UserIsValidAsync by position: 0 UserName, 1 Password, 2
        ''' MACID, 3 NewMACID. Example: UserIsValidAsync("user1", "pw", "m1", "m2") yields
        ''' inValues(2) = "m1", so MACID is "m1". Reordering the array in UserIsValidAsync without
        ''' changing these indexes would swap fields silently, since all four are strings.
        ''' </summary>
        Private Function OnBeginUserIsValid(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim UserName As String = CType(inValues(0),String)
            Dim Password As String = CType(inValues(1),String)
            Dim MACID As String = CType(inValues(2),String)
            Dim NewMACID As String = CType(inValues(3),String)
            Return Me.BeginUserIsValid(UserName, Password, MACID, NewMACID, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Boxes the string result into a one-element array for Results.
        ''' </summary>
        Private Function OnEndUserIsValid(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndUserIsValid(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Raises UserIsValidCompleted with the copied completion values when a handler is
        ''' attached; otherwise the outcome is dropped.
        ''' </summary>
        Private Sub OnUserIsValidCompleted(ByVal state As Object)
            If (Not (Me.UserIsValidCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent UserIsValidCompleted(Me, New UserIsValidCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Starts the check with Nothing as userState.
        ''' </summary>
        Public Sub UserIsValidAsync(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String)
            Me.UserIsValidAsync(UserName, Password, MACID, NewMACID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the three delegates on first use and queues the call. The method returns before
        ''' the service answers, and the result or error arrives only through UserIsValidCompleted.
        ''' </summary>
        Public Sub UserIsValidAsync(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal userState As Object)
            If (Me.onBeginUserIsValidDelegate Is Nothing) Then
                Me.onBeginUserIsValidDelegate = AddressOf Me.OnBeginUserIsValid
            End If
            If (Me.onEndUserIsValidDelegate Is Nothing) Then
                Me.onEndUserIsValidDelegate = AddressOf Me.OnEndUserIsValid
            End If
            If (Me.onUserIsValidCompletedDelegate Is Nothing) Then
                Me.onUserIsValidCompletedDelegate = AddressOf Me.OnUserIsValidCompleted
            End If
            ' The array order here (UserName, Password, MACID, NewMACID) is the order
            ' OnBeginUserIsValid reads by index.
            MyBase.InvokeAsync(Me.onBeginUserIsValidDelegate, New Object() {UserName, Password, MACID, NewMACID}, Me.onEndUserIsValidDelegate, Me.onUserIsValidCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Message-level UserIsValidWithVersion forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function UserIsValidWithVersion(ByVal request As UserIsValidWithVersionRequest) As UserIsValidWithVersionResponse Implements TradeDeskWSSoap.UserIsValidWithVersion
            Return MyBase.Channel.UserIsValidWithVersion(request)
        End Function
        
        ''' <summary>
        ''' Same as UserIsValid plus a fifth string, Version, copied into the body before sending.
        ''' The string in UserIsValidWithVersionResult is returned unchanged.
        ''' </summary>
        Public Function UserIsValidWithVersion(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal Version As String) As String
            Dim inValue As UserIsValidWithVersionRequest = New UserIsValidWithVersionRequest()
            inValue.Body = New UserIsValidWithVersionRequestBody()
            inValue.Body.UserName = UserName
            inValue.Body.Password = Password
            inValue.Body.MACID = MACID
            inValue.Body.NewMACID = NewMACID
            inValue.Body.Version = Version
            Dim retVal As UserIsValidWithVersionResponse = CType(Me,TradeDeskWSSoap).UserIsValidWithVersion(inValue)
            Return retVal.Body.UserIsValidWithVersionResult
        End Function
        
        ''' <summary>
        ''' Message-level begin step passed to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginUserIsValidWithVersion(ByVal request As UserIsValidWithVersionRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginUserIsValidWithVersion
            Return MyBase.Channel.BeginUserIsValidWithVersion(request, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Builds the five-field request and starts it; EndUserIsValidWithVersion completes it.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginUserIsValidWithVersion(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal Version As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As UserIsValidWithVersionRequest = New UserIsValidWithVersionRequest()
            inValue.Body = New UserIsValidWithVersionRequestBody()
            inValue.Body.UserName = UserName
            inValue.Body.Password = Password
            inValue.Body.MACID = MACID
            inValue.Body.NewMACID = NewMACID
            inValue.Body.Version = Version
            Return CType(Me,TradeDeskWSSoap).BeginUserIsValidWithVersion(inValue, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Message-level end step returning the whole response message.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_EndUserIsValidWithVersion(ByVal result As System.IAsyncResult) As UserIsValidWithVersionResponse Implements TradeDeskWSSoap.EndUserIsValidWithVersion
            Return MyBase.Channel.EndUserIsValidWithVersion(result)
        End Function
        
        ''' <summary>
        ''' Returns UserIsValidWithVersionResult from the finished call; remote errors surface here
        ''' as exceptions.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndUserIsValidWithVersion(ByVal result As System.IAsyncResult) As String
            Dim retVal As UserIsValidWithVersionResponse = CType(Me,TradeDeskWSSoap).EndUserIsValidWithVersion(result)
            Return retVal.Body.UserIsValidWithVersionResult
        End Function
        
        ''' <summary>
        ''' Reads five positions in the order UserIsValidWithVersionAsync wrote them, with Version
        ''' last at index 4. Example: the array {"user1", "pw", "m1", "m2", "2"} gives Version =
        ''' "2".
        ''' </summary>
        Private Function OnBeginUserIsValidWithVersion(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim UserName As String = CType(inValues(0),String)
            Dim Password As String = CType(inValues(1),String)
            Dim MACID As String = CType(inValues(2),String)
            Dim NewMACID As String = CType(inValues(3),String)
            Dim Version As String = CType(inValues(4),String)
            Return Me.BeginUserIsValidWithVersion(UserName, Password, MACID, NewMACID, Version, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Wraps the string result in the one-element Results array.
        ''' </summary>
        Private Function OnEndUserIsValidWithVersion(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndUserIsValidWithVersion(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Raises UserIsValidWithVersionCompleted when handlers are attached, forwarding Error so a
        ''' failed call is reported rather than thrown.
        ''' </summary>
        Private Sub OnUserIsValidWithVersionCompleted(ByVal state As Object)
            If (Not (Me.UserIsValidWithVersionCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent UserIsValidWithVersionCompleted(Me, New UserIsValidWithVersionCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Starts the versioned check without a userState.
        ''' </summary>
        Public Sub UserIsValidWithVersionAsync(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal Version As String)
            Me.UserIsValidWithVersionAsync(UserName, Password, MACID, NewMACID, Version, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the delegates once and queues the call with the five arguments packed into an
        ''' object array, in the order the OnBegin adapter expects.
        ''' </summary>
        Public Sub UserIsValidWithVersionAsync(ByVal UserName As String, ByVal Password As String, ByVal MACID As String, ByVal NewMACID As String, ByVal Version As String, ByVal userState As Object)
            If (Me.onBeginUserIsValidWithVersionDelegate Is Nothing) Then
                Me.onBeginUserIsValidWithVersionDelegate = AddressOf Me.OnBeginUserIsValidWithVersion
            End If
            If (Me.onEndUserIsValidWithVersionDelegate Is Nothing) Then
                Me.onEndUserIsValidWithVersionDelegate = AddressOf Me.OnEndUserIsValidWithVersion
            End If
            If (Me.onUserIsValidWithVersionCompletedDelegate Is Nothing) Then
                Me.onUserIsValidWithVersionCompletedDelegate = AddressOf Me.OnUserIsValidWithVersionCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginUserIsValidWithVersionDelegate, New Object() {UserName, Password, MACID, NewMACID, Version}, Me.onEndUserIsValidWithVersionDelegate, Me.onUserIsValidWithVersionCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Message-level SendTextMessage forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function SendTextMessage(ByVal request As SendTextMessageRequest) As SendTextMessageResponse Implements TradeDeskWSSoap.SendTextMessage
            Return MyBase.Channel.SendTextMessage(request)
        End Function
        
        ''' <summary>
        ''' Fills ToEmail, Subject, Message and FromEmail in a new body and returns the Boolean
        ''' SendTextMessageResult. The client only packages the strings; whatever is done with them
        ''' happens on the service side.
        ''' </summary>
        Public Function SendTextMessage(ByVal ToEmail As String, ByVal Subject As String, ByVal Message As String, ByVal FromEmail As String) As Boolean
            Dim inValue As SendTextMessageRequest = New SendTextMessageRequest()
            inValue.Body = New SendTextMessageRequestBody()
            inValue.Body.ToEmail = ToEmail
            inValue.Body.Subject = Subject
            inValue.Body.Message = Message
            inValue.Body.FromEmail = FromEmail
            Dim retVal As SendTextMessageResponse = CType(Me,TradeDeskWSSoap).SendTextMessage(inValue)
            Return retVal.Body.SendTextMessageResult
        End Function
        
        ''' <summary>
        ''' Message-level begin step forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginSendTextMessage(ByVal request As SendTextMessageRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginSendTextMessage
            Return MyBase.Channel.BeginSendTextMessage(request, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Builds the same four-field request and starts it; EndSendTextMessage gives the Boolean.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginSendTextMessage(ByVal ToEmail As String, ByVal Subject As String, ByVal Message As String, ByVal FromEmail As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As SendTextMessageRequest = New SendTextMessageRequest()
            inValue.Body = New SendTextMessageRequestBody()
            inValue.Body.ToEmail = ToEmail
            inValue.Body.Subject = Subject
            inValue.Body.Message = Message
            inValue.Body.FromEmail = FromEmail
            Return CType(Me,TradeDeskWSSoap).BeginSendTextMessage(inValue, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Message-level end step that yields the full SendTextMessageResponse.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_EndSendTextMessage(ByVal result As System.IAsyncResult) As SendTextMessageResponse Implements TradeDeskWSSoap.EndSendTextMessage
            Return MyBase.Channel.EndSendTextMessage(result)
        End Function
        
        ''' <summary>
        ''' Unwraps SendTextMessageResult after the interface end method returns; remote failures
        ''' are thrown here.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndSendTextMessage(ByVal result As System.IAsyncResult) As Boolean
            Dim retVal As SendTextMessageResponse = CType(Me,TradeDeskWSSoap).EndSendTextMessage(result)
            Return retVal.Body.SendTextMessageResult
        End Function
        
        ''' <summary>
        ''' Reads the array from SendTextMessageAsync by position: 0 ToEmail, 1 Subject, 2 Message,
        ''' 3 FromEmail. The order must stay in step with the array built there.
        ''' </summary>
        Private Function OnBeginSendTextMessage(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim ToEmail As String = CType(inValues(0),String)
            Dim Subject As String = CType(inValues(1),String)
            Dim Message As String = CType(inValues(2),String)
            Dim FromEmail As String = CType(inValues(3),String)
            Return Me.BeginSendTextMessage(ToEmail, Subject, Message, FromEmail, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Boxes the Boolean result into the one-element Results array.
        ''' </summary>
        Private Function OnEndSendTextMessage(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As Boolean = Me.EndSendTextMessage(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Raises SendTextMessageCompleted with the copied completion values if any handler is
        ''' attached.
        ''' </summary>
        Private Sub OnSendTextMessageCompleted(ByVal state As Object)
            If (Not (Me.SendTextMessageCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent SendTextMessageCompleted(Me, New SendTextMessageCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Queues the send with Nothing as userState.
        ''' </summary>
        Public Sub SendTextMessageAsync(ByVal ToEmail As String, ByVal Subject As String, ByVal Message As String, ByVal FromEmail As String)
            Me.SendTextMessageAsync(ToEmail, Subject, Message, FromEmail, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the three delegates on first use, then hands InvokeAsync the four strings in the
        ''' order OnBeginSendTextMessage reads them.
        ''' </summary>
        Public Sub SendTextMessageAsync(ByVal ToEmail As String, ByVal Subject As String, ByVal Message As String, ByVal FromEmail As String, ByVal userState As Object)
            If (Me.onBeginSendTextMessageDelegate Is Nothing) Then
                Me.onBeginSendTextMessageDelegate = AddressOf Me.OnBeginSendTextMessage
            End If
            If (Me.onEndSendTextMessageDelegate Is Nothing) Then
                Me.onEndSendTextMessageDelegate = AddressOf Me.OnEndSendTextMessage
            End If
            If (Me.onSendTextMessageCompletedDelegate Is Nothing) Then
                Me.onSendTextMessageCompletedDelegate = AddressOf Me.OnSendTextMessageCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginSendTextMessageDelegate, New Object() {ToEmail, Subject, Message, FromEmail}, Me.onEndSendTextMessageDelegate, Me.onSendTextMessageCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Message-level SendBrandedMessageSimple forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function SendBrandedMessageSimple(ByVal request As SendBrandedMessageSimpleRequest) As SendBrandedMessageSimpleResponse Implements TradeDeskWSSoap.SendBrandedMessageSimple
            Return MyBase.Channel.SendBrandedMessageSimple(request)
        End Function
        
        ''' <summary>
        ''' Parameter order differs from SendTextMessage: HTMLMessagePart comes first and ToEmail
        ''' third, so moving a call between the two methods needs care with positional arguments.
        ''' The Boolean SendBrandedMessageSimpleResult is returned unchanged.
        ''' </summary>
        Public Function SendBrandedMessageSimple(ByVal HTMLMessagePart As String, ByVal Subject As String, ByVal ToEmail As String, ByVal FromEmail As String) As Boolean
            Dim inValue As SendBrandedMessageSimpleRequest = New SendBrandedMessageSimpleRequest()
            inValue.Body = New SendBrandedMessageSimpleRequestBody()
            inValue.Body.HTMLMessagePart = HTMLMessagePart
            inValue.Body.Subject = Subject
            inValue.Body.ToEmail = ToEmail
            inValue.Body.FromEmail = FromEmail
            Dim retVal As SendBrandedMessageSimpleResponse = CType(Me,TradeDeskWSSoap).SendBrandedMessageSimple(inValue)
            Return retVal.Body.SendBrandedMessageSimpleResult
        End Function
        
        ''' <summary>
        ''' Message-level begin step forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginSendBrandedMessageSimple(ByVal request As SendBrandedMessageSimpleRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginSendBrandedMessageSimple
            Return MyBase.Channel.BeginSendBrandedMessageSimple(request, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Builds the four-field branded request and starts it; EndSendBrandedMessageSimple
        ''' finishes it.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginSendBrandedMessageSimple(ByVal HTMLMessagePart As String, ByVal Subject As String, ByVal ToEmail As String, ByVal FromEmail As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As SendBrandedMessageSimpleRequest = New SendBrandedMessageSimpleRequest()
            inValue.Body = New SendBrandedMessageSimpleRequestBody()
            inValue.Body.HTMLMessagePart = HTMLMessagePart
            inValue.Body.Subject = Subject
            inValue.Body.ToEmail = ToEmail
            inValue.Body.FromEmail = FromEmail
            Return CType(Me,TradeDeskWSSoap).BeginSendBrandedMessageSimple(inValue, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Message-level end step returning the whole response message.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_EndSendBrandedMessageSimple(ByVal result As System.IAsyncResult) As SendBrandedMessageSimpleResponse Implements TradeDeskWSSoap.EndSendBrandedMessageSimple
            Return MyBase.Channel.EndSendBrandedMessageSimple(result)
        End Function
        
        ''' <summary>
        ''' Returns SendBrandedMessageSimpleResult from the completed call; exceptions from the
        ''' service are raised here.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndSendBrandedMessageSimple(ByVal result As System.IAsyncResult) As Boolean
            Dim retVal As SendBrandedMessageSimpleResponse = CType(Me,TradeDeskWSSoap).EndSendBrandedMessageSimple(result)
            Return retVal.Body.SendBrandedMessageSimpleResult
        End Function
        
        ''' <summary>
        ''' Positions follow SendBrandedMessageSimpleAsync: 0 HTMLMessagePart, 1 Subject, 2 ToEmail,
        ''' 3 FromEmail. This differs from the SendTextMessage layout, so the two adapters cannot
        ''' share index logic.
        ''' </summary>
        Private Function OnBeginSendBrandedMessageSimple(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim HTMLMessagePart As String = CType(inValues(0),String)
            Dim Subject As String = CType(inValues(1),String)
            Dim ToEmail As String = CType(inValues(2),String)
            Dim FromEmail As String = CType(inValues(3),String)
            Return Me.BeginSendBrandedMessageSimple(HTMLMessagePart, Subject, ToEmail, FromEmail, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Boxes the Boolean result for Results.
        ''' </summary>
        Private Function OnEndSendBrandedMessageSimple(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As Boolean = Me.EndSendBrandedMessageSimple(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Raises SendBrandedMessageSimpleCompleted when handlers exist, passing Error and
        ''' UserState through.
        ''' </summary>
        Private Sub OnSendBrandedMessageSimpleCompleted(ByVal state As Object)
            If (Not (Me.SendBrandedMessageSimpleCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent SendBrandedMessageSimpleCompleted(Me, New SendBrandedMessageSimpleCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Queues the branded send without a userState.
        ''' </summary>
        Public Sub SendBrandedMessageSimpleAsync(ByVal HTMLMessagePart As String, ByVal Subject As String, ByVal ToEmail As String, ByVal FromEmail As String)
            Me.SendBrandedMessageSimpleAsync(HTMLMessagePart, Subject, ToEmail, FromEmail, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the delegates on first use and queues the call with the four strings in
        ''' HTMLMessagePart, Subject, ToEmail, FromEmail order.
        ''' </summary>
        Public Sub SendBrandedMessageSimpleAsync(ByVal HTMLMessagePart As String, ByVal Subject As String, ByVal ToEmail As String, ByVal FromEmail As String, ByVal userState As Object)
            If (Me.onBeginSendBrandedMessageSimpleDelegate Is Nothing) Then
                Me.onBeginSendBrandedMessageSimpleDelegate = AddressOf Me.OnBeginSendBrandedMessageSimple
            End If
            If (Me.onEndSendBrandedMessageSimpleDelegate Is Nothing) Then
                Me.onEndSendBrandedMessageSimpleDelegate = AddressOf Me.OnEndSendBrandedMessageSimple
            End If
            If (Me.onSendBrandedMessageSimpleCompletedDelegate Is Nothing) Then
                Me.onSendBrandedMessageSimpleCompletedDelegate = AddressOf Me.OnSendBrandedMessageSimpleCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginSendBrandedMessageSimpleDelegate, New Object() {HTMLMessagePart, Subject, ToEmail, FromEmail}, Me.onEndSendBrandedMessageSimpleDelegate, Me.onSendBrandedMessageSimpleCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Implements the contract's RetrieveAndSendCredentials at message level under a prefixed
        ''' name, leaving the plain name free for the string overload below. It forwards to the
        ''' channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_RetrieveAndSendCredentials(ByVal request As RetrieveAndSendCredentialsRequest) As RetrieveAndSendCredentialsResponse Implements TradeDeskWSSoap.RetrieveAndSendCredentials
            Return MyBase.Channel.RetrieveAndSendCredentials(request)
        End Function
        
        ''' <summary>
        ''' Puts UserName into a new body, sends it through the interface cast, which reaches the
        ''' prefixed implementation above, and returns the Boolean RetrieveAndSendCredentialsResult.
        ''' </summary>
        Public Function RetrieveAndSendCredentials(ByVal UserName As String) As Boolean
            Dim inValue As RetrieveAndSendCredentialsRequest = New RetrieveAndSendCredentialsRequest()
            inValue.Body = New RetrieveAndSendCredentialsRequestBody()
            inValue.Body.UserName = UserName
            Dim retVal As RetrieveAndSendCredentialsResponse = CType(Me,TradeDeskWSSoap).RetrieveAndSendCredentials(inValue)
            Return retVal.Body.RetrieveAndSendCredentialsResult
        End Function
        
        ''' <summary>
        ''' Message-level begin step, also under the prefixed name, forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_BeginRetrieveAndSendCredentials(ByVal request As RetrieveAndSendCredentialsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginRetrieveAndSendCredentials
            Return MyBase.Channel.BeginRetrieveAndSendCredentials(request, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Builds the one-field request and starts it; EndRetrieveAndSendCredentials returns the
        ''' Boolean.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginRetrieveAndSendCredentials(ByVal UserName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As RetrieveAndSendCredentialsRequest = New RetrieveAndSendCredentialsRequest()
            inValue.Body = New RetrieveAndSendCredentialsRequestBody()
            inValue.Body.UserName = UserName
            Return CType(Me,TradeDeskWSSoap).BeginRetrieveAndSendCredentials(inValue, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Message-level end step returning the full response.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_EndRetrieveAndSendCredentials(ByVal result As System.IAsyncResult) As RetrieveAndSendCredentialsResponse Implements TradeDeskWSSoap.EndRetrieveAndSendCredentials
            Return MyBase.Channel.EndRetrieveAndSendCredentials(result)
        End Function
        
        ''' <summary>
        ''' Unwraps RetrieveAndSendCredentialsResult; remote exceptions are thrown here.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndRetrieveAndSendCredentials(ByVal result As System.IAsyncResult) As Boolean
            Dim retVal As RetrieveAndSendCredentialsResponse = CType(Me,TradeDeskWSSoap).EndRetrieveAndSendCredentials(result)
            Return retVal.Body.RetrieveAndSendCredentialsResult
        End Function
        
        ''' <summary>
        ''' Reads UserName from element 0 of the one-element array built by
        ''' RetrieveAndSendCredentialsAsync.
        ''' </summary>
        Private Function OnBeginRetrieveAndSendCredentials(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim UserName As String = CType(inValues(0),String)
            Return Me.BeginRetrieveAndSendCredentials(UserName, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Wraps the Boolean result in the one-element Results array.
        ''' </summary>
        Private Function OnEndRetrieveAndSendCredentials(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As Boolean = Me.EndRetrieveAndSendCredentials(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Raises RetrieveAndSendCredentialsCompleted with the copied completion values if a
        ''' handler is attached.
        ''' </summary>
        Private Sub OnRetrieveAndSendCredentialsCompleted(ByVal state As Object)
            If (Not (Me.RetrieveAndSendCredentialsCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent RetrieveAndSendCredentialsCompleted(Me, New RetrieveAndSendCredentialsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Queues the call with Nothing as userState.
        ''' </summary>
        Public Sub RetrieveAndSendCredentialsAsync(ByVal UserName As String)
            Me.RetrieveAndSendCredentialsAsync(UserName, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the three delegates on first use and queues the call with {UserName}; completion
        ''' is reported only through the event.
        ''' </summary>
        Public Sub RetrieveAndSendCredentialsAsync(ByVal UserName As String, ByVal userState As Object)
            If (Me.onBeginRetrieveAndSendCredentialsDelegate Is Nothing) Then
                Me.onBeginRetrieveAndSendCredentialsDelegate = AddressOf Me.OnBeginRetrieveAndSendCredentials
            End If
            If (Me.onEndRetrieveAndSendCredentialsDelegate Is Nothing) Then
                Me.onEndRetrieveAndSendCredentialsDelegate = AddressOf Me.OnEndRetrieveAndSendCredentials
            End If
            If (Me.onRetrieveAndSendCredentialsCompletedDelegate Is Nothing) Then
                Me.onRetrieveAndSendCredentialsCompletedDelegate = AddressOf Me.OnRetrieveAndSendCredentialsCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginRetrieveAndSendCredentialsDelegate, New Object() {UserName}, Me.onEndRetrieveAndSendCredentialsDelegate, Me.onRetrieveAndSendCredentialsCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Message-level PostData forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function PostData(ByVal request As PostDataRequest) As PostDataResponse Implements TradeDeskWSSoap.PostData
            Return MyBase.Channel.PostData(request)
        End Function
        
        ''' <summary>
        ''' Passes URL and DataToPost to the service in the request body and returns its string
        ''' result. The client makes no request to URL itself; it only places the string in the
        ''' message.
        ''' </summary>
        Public Function PostData(ByVal URL As String, ByVal DataToPost As String) As String
            Dim inValue As PostDataRequest = New PostDataRequest()
            inValue.Body = New PostDataRequestBody()
            inValue.Body.URL = URL
            inValue.Body.DataToPost = DataToPost
            Dim retVal As PostDataResponse = CType(Me,TradeDeskWSSoap).PostData(inValue)
            Return retVal.Body.PostDataResult
        End Function
        
        ''' <summary>
        ''' Message-level begin step passed to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginPostData(ByVal request As PostDataRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginPostData
            Return MyBase.Channel.BeginPostData(request, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Builds the two-field request and starts it; EndPostData returns the string.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginPostData(ByVal URL As String, ByVal DataToPost As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As PostDataRequest = New PostDataRequest()
            inValue.Body = New PostDataRequestBody()
            inValue.Body.URL = URL
            inValue.Body.DataToPost = DataToPost
            Return CType(Me,TradeDeskWSSoap).BeginPostData(inValue, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Message-level end step returning the whole PostDataResponse.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_EndPostData(ByVal result As System.IAsyncResult) As PostDataResponse Implements TradeDeskWSSoap.EndPostData
            Return MyBase.Channel.EndPostData(result)
        End Function
        
        ''' <summary>
        ''' Returns PostDataResult from the finished call; service faults surface here as
        ''' exceptions.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndPostData(ByVal result As System.IAsyncResult) As String
            Dim retVal As PostDataResponse = CType(Me,TradeDeskWSSoap).EndPostData(result)
            Return retVal.Body.PostDataResult
        End Function
        
        ''' <summary>
        ''' Reads URL from index 0 and DataToPost from index 1, matching the array built in
        ''' PostDataAsync. Example: PostDataAsync("u", "d") gives URL = "u" and DataToPost = "d".
        ''' </summary>
        Private Function OnBeginPostData(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim URL As String = CType(inValues(0),String)
            Dim DataToPost As String = CType(inValues(1),String)
            Return Me.BeginPostData(URL, DataToPost, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Boxes the string result into the one-element Results array.
        ''' </summary>
        Private Function OnEndPostData(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndPostData(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Raises PostDataCompleted with the copied values when at least one handler exists.
        ''' </summary>
        Private Sub OnPostDataCompleted(ByVal state As Object)
            If (Not (Me.PostDataCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent PostDataCompleted(Me, New PostDataCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Queues the post without a userState.
        ''' </summary>
        Public Sub PostDataAsync(ByVal URL As String, ByVal DataToPost As String)
            Me.PostDataAsync(URL, DataToPost, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the delegates on first use and queues the call with {URL, DataToPost}; the string
        ''' result arrives only through PostDataCompleted.
        ''' </summary>
        Public Sub PostDataAsync(ByVal URL As String, ByVal DataToPost As String, ByVal userState As Object)
            If (Me.onBeginPostDataDelegate Is Nothing) Then
                Me.onBeginPostDataDelegate = AddressOf Me.OnBeginPostData
            End If
            If (Me.onEndPostDataDelegate Is Nothing) Then
                Me.onEndPostDataDelegate = AddressOf Me.OnEndPostData
            End If
            If (Me.onPostDataCompletedDelegate Is Nothing) Then
                Me.onPostDataCompletedDelegate = AddressOf Me.OnPostDataCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginPostDataDelegate, New Object() {URL, DataToPost}, Me.onEndPostDataDelegate, Me.onPostDataCompletedDelegate, userState)
        End Sub
        
        ''' <summary>
        ''' Message-level PostAuthorizedData forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function PostAuthorizedData(ByVal request As PostAuthorizedDataRequest) As PostAuthorizedDataResponse Implements TradeDeskWSSoap.PostAuthorizedData
            Return MyBase.Channel.PostAuthorizedData(request)
        End Function
        
        ''' <summary>
        ''' Like PostData but also copies authorzationHeader into the body. The three strings travel
        ''' as message fields and the service's string reply is returned unchanged.
        ''' </summary>
        Public Function PostAuthorizedData(ByVal URL As String, ByVal DataToPost As String, ByVal authorzationHeader As String) As String
            Dim inValue As PostAuthorizedDataRequest = New PostAuthorizedDataRequest()
            inValue.Body = New PostAuthorizedDataRequestBody()
            inValue.Body.URL = URL
            inValue.Body.DataToPost = DataToPost
            inValue.Body.authorzationHeader = authorzationHeader
            Dim retVal As PostAuthorizedDataResponse = CType(Me,TradeDeskWSSoap).PostAuthorizedData(inValue)
            Return retVal.Body.PostAuthorizedDataResult
        End Function
        
        ''' <summary>
        ''' Message-level begin step forwarded to the channel.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginPostAuthorizedData(ByVal request As PostAuthorizedDataRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements TradeDeskWSSoap.BeginPostAuthorizedData
            Return MyBase.Channel.BeginPostAuthorizedData(request, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Builds the three-field request and starts it; EndPostAuthorizedData finishes it.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginPostAuthorizedData(ByVal URL As String, ByVal DataToPost As String, ByVal authorzationHeader As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As PostAuthorizedDataRequest = New PostAuthorizedDataRequest()
            inValue.Body = New PostAuthorizedDataRequestBody()
            inValue.Body.URL = URL
            inValue.Body.DataToPost = DataToPost
            inValue.Body.authorzationHeader = authorzationHeader
            Return CType(Me,TradeDeskWSSoap).BeginPostAuthorizedData(inValue, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Message-level end step returning the full response message.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function TradeDeskWS_TradeDeskWSSoap_EndPostAuthorizedData(ByVal result As System.IAsyncResult) As PostAuthorizedDataResponse Implements TradeDeskWSSoap.EndPostAuthorizedData
            Return MyBase.Channel.EndPostAuthorizedData(result)
        End Function
        
        ''' <summary>
        ''' Unwraps PostAuthorizedDataResult from the completed call; remote errors are thrown here.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndPostAuthorizedData(ByVal result As System.IAsyncResult) As String
            Dim retVal As PostAuthorizedDataResponse = CType(Me,TradeDeskWSSoap).EndPostAuthorizedData(result)
            Return retVal.Body.PostAuthorizedDataResult
        End Function
        
        ''' <summary>
        ''' Reads three positions in the order PostAuthorizedDataAsync wrote them: 0 URL, 1
        ''' DataToPost, 2 authorzationHeader. All are strings, so a mismatch would compile and send
        ''' swapped values.
        ''' </summary>
        Private Function OnBeginPostAuthorizedData(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim URL As String = CType(inValues(0),String)
            Dim DataToPost As String = CType(inValues(1),String)
            Dim authorzationHeader As String = CType(inValues(2),String)
            Return Me.BeginPostAuthorizedData(URL, DataToPost, authorzationHeader, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Wraps the string result in the one-element Results array.
        ''' </summary>
        Private Function OnEndPostAuthorizedData(ByVal result As System.IAsyncResult) As Object()
            Dim retVal As String = Me.EndPostAuthorizedData(result)
            Return New Object() {retVal}
        End Function
        
        ''' <summary>
        ''' Raises PostAuthorizedDataCompleted when a handler is attached, copying Results, Error,
        ''' Cancelled and UserState.
        ''' </summary>
        Private Sub OnPostAuthorizedDataCompleted(ByVal state As Object)
            If (Not (Me.PostAuthorizedDataCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of TradeDeskWSSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent PostAuthorizedDataCompleted(Me, New PostAuthorizedDataCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Queues the call with Nothing as userState.
        ''' </summary>
        Public Sub PostAuthorizedDataAsync(ByVal URL As String, ByVal DataToPost As String, ByVal authorzationHeader As String)
            Me.PostAuthorizedDataAsync(URL, DataToPost, authorzationHeader, Nothing)
        End Sub
        
        ''' <summary>
        ''' Caches the three delegates on first use and queues the call with the three strings. It
        ''' returns at once, and the outcome or error is delivered only through
        ''' PostAuthorizedDataCompleted.
        ''' </summary>
        Public Sub PostAuthorizedDataAsync(ByVal URL As String, ByVal DataToPost As String, ByVal authorzationHeader As String, ByVal userState As Object)
            If (Me.onBeginPostAuthorizedDataDelegate Is Nothing) Then
                Me.onBeginPostAuthorizedDataDelegate = AddressOf Me.OnBeginPostAuthorizedData
            End If
            If (Me.onEndPostAuthorizedDataDelegate Is Nothing) Then
                Me.onEndPostAuthorizedDataDelegate = AddressOf Me.OnEndPostAuthorizedData
            End If
            If (Me.onPostAuthorizedDataCompletedDelegate Is Nothing) Then
                Me.onPostAuthorizedDataCompletedDelegate = AddressOf Me.OnPostAuthorizedDataCompleted
            End If
            MyBase.InvokeAsync(Me.onBeginPostAuthorizedDataDelegate, New Object() {URL, DataToPost, authorzationHeader}, Me.onEndPostAuthorizedDataDelegate, Me.onPostAuthorizedDataCompletedDelegate, userState)
        End Sub
    End Class
    
End Namespace
