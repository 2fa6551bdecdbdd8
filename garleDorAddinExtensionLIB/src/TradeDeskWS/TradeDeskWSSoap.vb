' Declares the client-side WCF contract for a SOAP web service. It has no callback contract, so
' each call is a plain request and reply. Every operation appears three times: as a blocking
' method, and as a Begin/End pair following the .NET asynchronous programming model that sends the
' same SOAP action. A proxy built on this interface lets each caller pick either style per call.
' Except for NotifyUserAlive, every operation takes one request object and returns one response
' object instead of bare parameters.
Imports System.CodeDom.Compiler
Imports System.ServiceModel

Namespace TradeDeskWS

    ''' <summary>
    ''' ConfigurationName is the value that a client endpoint's contract setting in the application
    ''' configuration must name for this interface to be bound to an address and binding.
    ''' </summary>
    <GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
    <ServiceContractAttribute(ConfigurationName:="TradeDeskWS.TradeDeskWSSoap")>
    Public Interface TradeDeskWSSoap

        ''' <summary>
        ''' NotifyUserAlive sends a bare Int64 and receives a Boolean. ReplyAction "*" means no
        ''' particular action header is required on the reply message.
        ''' </summary>
        <OperationContractAttribute(Action:="http://tempuri.org/NotifyUserAlive", ReplyAction:="*")>
        Function NotifyUserAlive(ByVal e As System.Int64) As Boolean
        ''' <summary>
        ''' AsyncPattern:=True marks this Begin method and the matching End method below as the
        ''' asynchronous form of the same operation. Both share the Action of the blocking method,
        ''' so the service sees one operation either way.
        ''' </summary>
        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/NotifyUserAlive", ReplyAction:="*")>
        Function BeginNotifyUserAlive(ByVal e As System.Int64, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ''' <summary>
        ''' EndNotifyUserAlive takes the IAsyncResult returned by BeginNotifyUserAlive or passed to
        ''' its callback, waits for completion if needed, and returns the Boolean. A failure during
        ''' the exchange surfaces as an exception from this End call.
        ''' </summary>
        Function EndNotifyUserAlive(ByVal result As System.IAsyncResult) As Boolean

        ''' <summary>
        ''' LogOut and the operations after it wrap their arguments in Request types and their
        ''' results in Response types, so fields can be added to a message without changing these
        ''' signatures.
        ''' </summary>
        <OperationContractAttribute(Action:="http://tempuri.org/LogOut", ReplyAction:="*")>
        Function LogOut(ByVal request As LogOutRequest) As LogOutResponse

        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/LogOut", ReplyAction:="*")>
        Function BeginLogOut(ByVal request As LogOutRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Function EndLogOut(ByVal result As System.IAsyncResult) As LogOutResponse

        ''' <summary>
        ''' GetCurrentVerion and GetCurrentVersionWPF below send different actions, so they reach
        ''' separate service operations even though their names differ by little.
        ''' </summary>
        <OperationContractAttribute(Action:="http://tempuri.org/GetCurrentVerion", ReplyAction:="*")>
        Function GetCurrentVerion(ByVal request As GetCurrentVerionRequest) As GetCurrentVerionResponse

        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/GetCurrentVerion", ReplyAction:="*")>
        Function BeginGetCurrentVerion(ByVal request As GetCurrentVerionRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Function EndGetCurrentVerion(ByVal result As System.IAsyncResult) As GetCurrentVerionResponse

        <OperationContractAttribute(Action:="http://tempuri.org/GetCurrentVersionWPF", ReplyAction:="*")>
        Function GetCurrentVersionWPF(ByVal request As GetCurrentVersionWPFRequest) As GetCurrentVersionWPFResponse

        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/GetCurrentVersionWPF", ReplyAction:="*")>
        Function BeginGetCurrentVersionWPF(ByVal request As GetCurrentVersionWPFRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Function EndGetCurrentVersionWPF(ByVal result As System.IAsyncResult) As GetCurrentVersionWPFResponse

        <OperationContractAttribute(Action:="http://tempuri.org/GetInstallInstructionsWPF", ReplyAction:="*")>
        Function GetInstallInstructionsWPF(ByVal request As GetInstallInstructionsWPFRequest) As GetInstallInstructionsWPFResponse

        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/GetInstallInstructionsWPF", ReplyAction:="*")>
        Function BeginGetInstallInstructionsWPF(ByVal request As GetInstallInstructionsWPFRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Function EndGetInstallInstructionsWPF(ByVal result As System.IAsyncResult) As GetInstallInstructionsWPFResponse

        ''' <summary>
        ''' UserIsValid and UserIsValidWithVersion are separate operations with their own request
        ''' and response types; choosing one over the other changes which action header is sent.
        ''' </summary>
        <OperationContractAttribute(Action:="http://tempuri.org/UserIsValid", ReplyAction:="*")>
        Function UserIsValid(ByVal request As UserIsValidRequest) As UserIsValidResponse

        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/UserIsValid", ReplyAction:="*")>
        Function BeginUserIsValid(ByVal request As UserIsValidRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Function EndUserIsValid(ByVal result As System.IAsyncResult) As UserIsValidResponse

        <OperationContractAttribute(Action:="http://tempuri.org/UserIsValidWithVersion", ReplyAction:="*")>
        Function UserIsValidWithVersion(ByVal request As UserIsValidWithVersionRequest) As UserIsValidWithVersionResponse

        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/UserIsValidWithVersion", ReplyAction:="*")>
        Function BeginUserIsValidWithVersion(ByVal request As UserIsValidWithVersionRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Function EndUserIsValidWithVersion(ByVal result As System.IAsyncResult) As UserIsValidWithVersionResponse

        ''' <summary>
        ''' SendTextMessage and SendBrandedMessageSimple, like all the blocking methods here, hold
        ''' the calling thread until the reply arrives unless their Begin form is used instead.
        ''' </summary>
        <OperationContractAttribute(Action:="http://tempuri.org/SendTextMessage", ReplyAction:="*")>
        Function SendTextMessage(ByVal request As SendTextMessageRequest) As SendTextMessageResponse

        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/SendTextMessage", ReplyAction:="*")>
        Function BeginSendTextMessage(ByVal request As SendTextMessageRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Function EndSendTextMessage(ByVal result As System.IAsyncResult) As SendTextMessageResponse

        <OperationContractAttribute(Action:="http://tempuri.org/SendBrandedMessageSimple", ReplyAction:="*")>
        Function SendBrandedMessageSimple(ByVal request As SendBrandedMessageSimpleRequest) As SendBrandedMessageSimpleResponse

        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/SendBrandedMessageSimple", ReplyAction:="*")>
        Function BeginSendBrandedMessageSimple(ByVal request As SendBrandedMessageSimpleRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Function EndSendBrandedMessageSimple(ByVal result As System.IAsyncResult) As SendBrandedMessageSimpleResponse

        <OperationContractAttribute(Action:="http://tempuri.org/RetrieveAndSendCredentials", ReplyAction:="*")>
        Function RetrieveAndSendCredentials(ByVal request As RetrieveAndSendCredentialsRequest) As RetrieveAndSendCredentialsResponse

        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/RetrieveAndSendCredentials", ReplyAction:="*")>
        Function BeginRetrieveAndSendCredentials(ByVal request As RetrieveAndSendCredentialsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Function EndRetrieveAndSendCredentials(ByVal result As System.IAsyncResult) As RetrieveAndSendCredentialsResponse

        ''' <summary>
        ''' PostData and PostAuthorizedData send distinct actions, so switching a caller between
        ''' them changes the target operation, not only the request type.
        ''' </summary>
        <OperationContractAttribute(Action:="http://tempuri.org/PostData", ReplyAction:="*")>
        Function PostData(ByVal request As PostDataRequest) As PostDataResponse

        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/PostData", ReplyAction:="*")>
        Function BeginPostData(ByVal request As PostDataRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Function EndPostData(ByVal result As System.IAsyncResult) As PostDataResponse

        <OperationContractAttribute(Action:="http://tempuri.org/PostAuthorizedData", ReplyAction:="*")>
        Function PostAuthorizedData(ByVal request As PostAuthorizedDataRequest) As PostAuthorizedDataResponse

        ''' <summary>
        ''' As in every Begin method here, the asyncState argument comes back as AsyncState on the
        ''' returned IAsyncResult, where the callback can read it.
        ''' </summary>
        <OperationContractAttribute(AsyncPattern:=True, Action:="http://tempuri.org/PostAuthorizedData", ReplyAction:="*")>
        Function BeginPostAuthorizedData(ByVal request As PostAuthorizedDataRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Function EndPostAuthorizedData(ByVal result As System.IAsyncResult) As PostAuthorizedDataResponse
    End Interface
End Namespace
