' Declares the client-side WCF service contract for a SOAP service, giving each remote operation
' in two forms: a blocking call, and an asynchronous Begin/End pair mapped to the same SOAP
' action. A proxy or ChannelFactory built on this interface turns each call into a request
' message. The Begin method starts the exchange, and the matching End method, given the same
' IAsyncResult, yields the reply. Apart from NotifyUserAlive, every operation takes one request
' wrapper object and returns one response wrapper, so arguments and results travel inside those
' types.
Namespace TradeDeskWS
    
    ''' <summary>
    ''' ConfigurationName is the contract name that client endpoint entries in the application
    ''' configuration refer to. Renaming the interface keeps endpoint lookup working only while this
    ''' string still matches those entries.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="TradeDeskWS.TradeDeskWSSoap")>  _
    Public Interface TradeDeskWSSoap
        
        ''' <summary>
        ''' This is the only operation that takes a bare Long and returns a Boolean instead of
        ''' wrapper types. A ReplyAction of an asterisk lets the client accept a reply carrying any
        ''' action header.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/NotifyUserAlive", ReplyAction:="*")>  _
        Function NotifyUserAlive(ByVal e As Long) As Boolean
        
        ''' <summary>
        ''' AsyncPattern marks this as the starting half of the asynchronous form. Its Action equals
        ''' the synchronous one, so WCF treats both as one operation on the wire. The callback runs
        ''' when the call completes, and asyncState comes back as the result's AsyncState.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/NotifyUserAlive", ReplyAction:="*")>  _
        Function BeginNotifyUserAlive(ByVal e As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        ''' <summary>
        ''' This method has no attribute because WCF pairs it with BeginNotifyUserAlive by name.
        ''' Call it once with the IAsyncResult that Begin returned; if the call is still running, it
        ''' blocks until it completes.
        ''' </summary>
        Function EndNotifyUserAlive(ByVal result As System.IAsyncResult) As Boolean
        
        ''' <summary>
        ''' From here on, each operation repeats the same three-member shape. Adding an operation
        ''' means declaring all three members, with the same Action string on the synchronous and
        ''' Begin members.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/LogOut", ReplyAction:="*")>  _
        Function LogOut(ByVal request As LogOutRequest) As LogOutResponse
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/LogOut", ReplyAction:="*")>  _
        Function BeginLogOut(ByVal request As LogOutRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        ''' <summary>
        ''' The reply comes back as a LogOutResponse wrapper rather than an unwrapped value, so
        ''' callers read the outcome from its members.
        ''' </summary>
        Function EndLogOut(ByVal result As System.IAsyncResult) As LogOutResponse
        
        ''' <summary>
        ''' The server dispatches on this Action string character for character. Changing
        ''' GetCurrentVerion in the method name or the Action without a matching change on the
        ''' server breaks the call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetCurrentVerion", ReplyAction:="*")>  _
        Function GetCurrentVerion(ByVal request As GetCurrentVerionRequest) As GetCurrentVerionResponse
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetCurrentVerion", ReplyAction:="*")>  _
        Function BeginGetCurrentVerion(ByVal request As GetCurrentVerionRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndGetCurrentVerion(ByVal result As System.IAsyncResult) As GetCurrentVerionResponse
        
        ''' <summary>
        ''' This operation has its own Action and its own request and response types, separate from
        ''' GetCurrentVerion, so the two can carry different payloads.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetCurrentVersionWPF", ReplyAction:="*")>  _
        Function GetCurrentVersionWPF(ByVal request As GetCurrentVersionWPFRequest) As GetCurrentVersionWPFResponse
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetCurrentVersionWPF", ReplyAction:="*")>  _
        Function BeginGetCurrentVersionWPF(ByVal request As GetCurrentVersionWPFRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndGetCurrentVersionWPF(ByVal result As System.IAsyncResult) As GetCurrentVersionWPFResponse
        
        ''' <summary>
        ''' Callers that must not block, such as a UI thread, can use the Begin/End pair below and
        ''' finish the work in the callback.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetInstallInstructionsWPF", ReplyAction:="*")>  _
        Function GetInstallInstructionsWPF(ByVal request As GetInstallInstructionsWPFRequest) As GetInstallInstructionsWPFResponse
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/GetInstallInstructionsWPF", ReplyAction:="*")>  _
        Function BeginGetInstallInstructionsWPF(ByVal request As GetInstallInstructionsWPFRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndGetInstallInstructionsWPF(ByVal result As System.IAsyncResult) As GetInstallInstructionsWPFResponse
        
        ''' <summary>
        ''' The validation result arrives inside UserIsValidResponse, and the contract itself
        ''' defines no particular field for it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UserIsValid", ReplyAction:="*")>  _
        Function UserIsValid(ByVal request As UserIsValidRequest) As UserIsValidResponse
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/UserIsValid", ReplyAction:="*")>  _
        Function BeginUserIsValid(ByVal request As UserIsValidRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndUserIsValid(ByVal result As System.IAsyncResult) As UserIsValidResponse
        
        ''' <summary>
        ''' UserIsValidWithVersion is a distinct operation from UserIsValid, so a caller that needs
        ''' both answers makes two round trips.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UserIsValidWithVersion", ReplyAction:="*")>  _
        Function UserIsValidWithVersion(ByVal request As UserIsValidWithVersionRequest) As UserIsValidWithVersionResponse
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/UserIsValidWithVersion", ReplyAction:="*")>  _
        Function BeginUserIsValidWithVersion(ByVal request As UserIsValidWithVersionRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndUserIsValidWithVersion(ByVal result As System.IAsyncResult) As UserIsValidWithVersionResponse
        
        ''' <summary>
        ''' Each messaging operation below follows the same request/response wrapper convention, and
        ''' its Begin and End members must stay paired by name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/SendTextMessage", ReplyAction:="*")>  _
        Function SendTextMessage(ByVal request As SendTextMessageRequest) As SendTextMessageResponse
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/SendTextMessage", ReplyAction:="*")>  _
        Function BeginSendTextMessage(ByVal request As SendTextMessageRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndSendTextMessage(ByVal result As System.IAsyncResult) As SendTextMessageResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/SendBrandedMessageSimple", ReplyAction:="*")>  _
        Function SendBrandedMessageSimple(ByVal request As SendBrandedMessageSimpleRequest) As SendBrandedMessageSimpleResponse
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/SendBrandedMessageSimple", ReplyAction:="*")>  _
        Function BeginSendBrandedMessageSimple(ByVal request As SendBrandedMessageSimpleRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndSendBrandedMessageSimple(ByVal result As System.IAsyncResult) As SendBrandedMessageSimpleResponse
        
        ''' <summary>
        ''' The contract sets no protection or security attributes here, so how credentials travel
        ''' depends on the binding configured for the endpoint.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/RetrieveAndSendCredentials", ReplyAction:="*")>  _
        Function RetrieveAndSendCredentials(ByVal request As RetrieveAndSendCredentialsRequest) As RetrieveAndSendCredentialsResponse
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/RetrieveAndSendCredentials", ReplyAction:="*")>  _
        Function BeginRetrieveAndSendCredentials(ByVal request As RetrieveAndSendCredentialsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndRetrieveAndSendCredentials(ByVal result As System.IAsyncResult) As RetrieveAndSendCredentialsResponse
        
        ''' <summary>
        ''' PostData and PostAuthorizedData have different Actions, so the server routes them
        ''' separately even if their wrapper contents look alike.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/PostData", ReplyAction:="*")>  _
        Function PostData(ByVal request As PostDataRequest) As PostDataResponse
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/PostData", ReplyAction:="*")>  _
        Function BeginPostData(ByVal request As PostDataRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndPostData(ByVal result As System.IAsyncResult) As PostDataResponse
        
        ''' <summary>
        ''' Any authorization data this call needs must travel inside PostAuthorizedDataRequest or
        ''' in the binding, because the operation declares nothing else.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/PostAuthorizedData", ReplyAction:="*")>  _
        Function PostAuthorizedData(ByVal request As PostAuthorizedDataRequest) As PostAuthorizedDataResponse
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/PostAuthorizedData", ReplyAction:="*")>  _
        Function BeginPostAuthorizedData(ByVal request As PostAuthorizedDataRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        ''' <summary>
        ''' Faults returned by the service for an asynchronous call are raised here when End is
        ''' called, so error handling belongs around this call as well as around Begin.
        ''' </summary>
        Function EndPostAuthorizedData(ByVal result As System.IAsyncResult) As PostAuthorizedDataResponse
        
    End Interface
    
End Namespace
