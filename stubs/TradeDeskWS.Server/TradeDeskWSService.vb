' Stand-in for the vendor's TradeDeskWS SOAP service (TradeDeskWS.asmx), which can't be had.
' It serves, on the same contract, the calls that 003 (alreLix) and 008 (the trading desk) make:
' the versions and the install instructions come from files in the folder it is given; the login
' calls are a licence check and always refuse; the session calls find no session; the other
' operations of the contract answer with a fault saying they are not served.

''' <summary>
''' One instance serves every call (see TradeDeskWSHost), so the folder is fixed for its life.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class TradeDeskWSService
    Implements TradeDeskWSSoap

    ''' <summary>The version record 003 compares with its own garleDorVersion_WPF.XML.</summary>
    Public Const VersionWPFFile As String = "garleDorVersion_WPF.XML"
    ''' <summary>The version record of the older desk (GetCurrentVerion).</summary>
    Public Const VersionFile As String = "garleDorVersion.XML"
    ''' <summary>The install-instruction XML that 003 hands to InstallClient.BeginInstall.</summary>
    Public Const InstallInstructionsWPFFile As String = "garleDorInstallInstructions_WPF.XML"

    Private ReadOnly _Folder As String

    Public Sub New(Folder As String)
        _Folder = Folder
    End Sub

    Private Function ReadServedFile(Name As String) As String
        Dim p As String = Path.Combine(_Folder, Name)
        If Not File.Exists(p) Then Throw New FaultException(Name & " is not in the served folder.")
        Return File.ReadAllText(p)
    End Function

    Private Shared Function NotServed(Operation As String) As FaultException
        Return New FaultException(Operation & " is not served by this stand-in.")
    End Function

    ' The asynchronous forms of the contract run the synchronous one and complete at once.
    Private Shared Function Completed(Value As Func(Of Object), callback As AsyncCallback, asyncState As Object) As IAsyncResult
        Dim t As New TaskCompletionSource(Of Object)(asyncState)
        Try
            t.SetResult(Value())
        Catch ex As Exception
            t.SetException(ex)
        End Try
        If callback IsNot Nothing Then callback(t.Task)
        Return t.Task
    End Function

    Private Shared Function Result(r As IAsyncResult) As Object
        Return CType(r, Task(Of Object)).GetAwaiter().GetResult()
    End Function

    ' No session is ever opened (every login is refused), so a heartbeat finds none.
    Public Function NotifyUserAlive(e As Long) As Boolean Implements TradeDeskWSSoap.NotifyUserAlive
        Return False
    End Function

    ' No session is ever opened, so there is none to end.
    Public Function LogOut(request As LogOutRequest) As LogOutResponse Implements TradeDeskWSSoap.LogOut
        Return New LogOutResponse With {.Body = New LogOutResponseBody With {.LogOutResult = False}}
    End Function

    Public Function GetCurrentVerion(request As GetCurrentVerionRequest) As GetCurrentVerionResponse Implements TradeDeskWSSoap.GetCurrentVerion
        Return New GetCurrentVerionResponse With {.Body = New GetCurrentVerionResponseBody With {.GetCurrentVerionResult = ReadServedFile(VersionFile)}}
    End Function

    Public Function GetCurrentVersionWPF(request As GetCurrentVersionWPFRequest) As GetCurrentVersionWPFResponse Implements TradeDeskWSSoap.GetCurrentVersionWPF
        Return New GetCurrentVersionWPFResponse With {.Body = New GetCurrentVersionWPFResponseBody With {.GetCurrentVersionWPFResult = ReadServedFile(VersionWPFFile)}}
    End Function

    Public Function GetInstallInstructionsWPF(request As GetInstallInstructionsWPFRequest) As GetInstallInstructionsWPFResponse Implements TradeDeskWSSoap.GetInstallInstructionsWPF
        Return New GetInstallInstructionsWPFResponse With {.Body = New GetInstallInstructionsWPFResponseBody With {.GetInstallInstructionsWPFResult = ReadServedFile(InstallInstructionsWPFFile)}}
    End Function

    ' Licence check: a licence server's stand-in always refuses. An empty answer is what the
    ' desk's login reads as "Logon Failed."
    Public Function UserIsValid(request As UserIsValidRequest) As UserIsValidResponse Implements TradeDeskWSSoap.UserIsValid
        Return New UserIsValidResponse With {.Body = New UserIsValidResponseBody With {.UserIsValidResult = String.Empty}}
    End Function

    Public Function UserIsValidWithVersion(request As UserIsValidWithVersionRequest) As UserIsValidWithVersionResponse Implements TradeDeskWSSoap.UserIsValidWithVersion
        Return New UserIsValidWithVersionResponse With {.Body = New UserIsValidWithVersionResponseBody With {.UserIsValidWithVersionResult = String.Empty}}
    End Function

    ' The stand-in holds no accounts, so no credentials are found.
    Public Function RetrieveAndSendCredentials(request As RetrieveAndSendCredentialsRequest) As RetrieveAndSendCredentialsResponse Implements TradeDeskWSSoap.RetrieveAndSendCredentials
        Return New RetrieveAndSendCredentialsResponse(New RetrieveAndSendCredentialsResponseBody(False))
    End Function

    Public Function SendTextMessage(request As SendTextMessageRequest) As SendTextMessageResponse Implements TradeDeskWSSoap.SendTextMessage
        Throw NotServed("SendTextMessage")
    End Function

    Public Function SendBrandedMessageSimple(request As SendBrandedMessageSimpleRequest) As SendBrandedMessageSimpleResponse Implements TradeDeskWSSoap.SendBrandedMessageSimple
        Throw NotServed("SendBrandedMessageSimple")
    End Function

    Public Function PostData(request As PostDataRequest) As PostDataResponse Implements TradeDeskWSSoap.PostData
        Throw NotServed("PostData")
    End Function

    Public Function PostAuthorizedData(request As PostAuthorizedDataRequest) As PostAuthorizedDataResponse Implements TradeDeskWSSoap.PostAuthorizedData
        Throw NotServed("PostAuthorizedData")
    End Function

#Region "Asynchronous forms"
    Public Function BeginNotifyUserAlive(e As Long, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginNotifyUserAlive
        Return Completed(Function() NotifyUserAlive(e), callback, asyncState)
    End Function
    Public Function EndNotifyUserAlive(r As IAsyncResult) As Boolean Implements TradeDeskWSSoap.EndNotifyUserAlive
        Return Result(r)
    End Function
    Public Function BeginLogOut(request As LogOutRequest, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginLogOut
        Return Completed(Function() LogOut(request), callback, asyncState)
    End Function
    Public Function EndLogOut(r As IAsyncResult) As LogOutResponse Implements TradeDeskWSSoap.EndLogOut
        Return Result(r)
    End Function
    Public Function BeginGetCurrentVerion(request As GetCurrentVerionRequest, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginGetCurrentVerion
        Return Completed(Function() GetCurrentVerion(request), callback, asyncState)
    End Function
    Public Function EndGetCurrentVerion(r As IAsyncResult) As GetCurrentVerionResponse Implements TradeDeskWSSoap.EndGetCurrentVerion
        Return Result(r)
    End Function
    Public Function BeginGetCurrentVersionWPF(request As GetCurrentVersionWPFRequest, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginGetCurrentVersionWPF
        Return Completed(Function() GetCurrentVersionWPF(request), callback, asyncState)
    End Function
    Public Function EndGetCurrentVersionWPF(r As IAsyncResult) As GetCurrentVersionWPFResponse Implements TradeDeskWSSoap.EndGetCurrentVersionWPF
        Return Result(r)
    End Function
    Public Function BeginGetInstallInstructionsWPF(request As GetInstallInstructionsWPFRequest, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginGetInstallInstructionsWPF
        Return Completed(Function() GetInstallInstructionsWPF(request), callback, asyncState)
    End Function
    Public Function EndGetInstallInstructionsWPF(r As IAsyncResult) As GetInstallInstructionsWPFResponse Implements TradeDeskWSSoap.EndGetInstallInstructionsWPF
        Return Result(r)
    End Function
    Public Function BeginUserIsValid(request As UserIsValidRequest, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginUserIsValid
        Return Completed(Function() UserIsValid(request), callback, asyncState)
    End Function
    Public Function EndUserIsValid(r As IAsyncResult) As UserIsValidResponse Implements TradeDeskWSSoap.EndUserIsValid
        Return Result(r)
    End Function
    Public Function BeginUserIsValidWithVersion(request As UserIsValidWithVersionRequest, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginUserIsValidWithVersion
        Return Completed(Function() UserIsValidWithVersion(request), callback, asyncState)
    End Function
    Public Function EndUserIsValidWithVersion(r As IAsyncResult) As UserIsValidWithVersionResponse Implements TradeDeskWSSoap.EndUserIsValidWithVersion
        Return Result(r)
    End Function
    Public Function BeginSendTextMessage(request As SendTextMessageRequest, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginSendTextMessage
        Return Completed(Function() SendTextMessage(request), callback, asyncState)
    End Function
    Public Function EndSendTextMessage(r As IAsyncResult) As SendTextMessageResponse Implements TradeDeskWSSoap.EndSendTextMessage
        Return Result(r)
    End Function
    Public Function BeginSendBrandedMessageSimple(request As SendBrandedMessageSimpleRequest, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginSendBrandedMessageSimple
        Return Completed(Function() SendBrandedMessageSimple(request), callback, asyncState)
    End Function
    Public Function EndSendBrandedMessageSimple(r As IAsyncResult) As SendBrandedMessageSimpleResponse Implements TradeDeskWSSoap.EndSendBrandedMessageSimple
        Return Result(r)
    End Function
    Public Function BeginRetrieveAndSendCredentials(request As RetrieveAndSendCredentialsRequest, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginRetrieveAndSendCredentials
        Return Completed(Function() RetrieveAndSendCredentials(request), callback, asyncState)
    End Function
    Public Function EndRetrieveAndSendCredentials(r As IAsyncResult) As RetrieveAndSendCredentialsResponse Implements TradeDeskWSSoap.EndRetrieveAndSendCredentials
        Return Result(r)
    End Function
    Public Function BeginPostData(request As PostDataRequest, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginPostData
        Return Completed(Function() PostData(request), callback, asyncState)
    End Function
    Public Function EndPostData(r As IAsyncResult) As PostDataResponse Implements TradeDeskWSSoap.EndPostData
        Return Result(r)
    End Function
    Public Function BeginPostAuthorizedData(request As PostAuthorizedDataRequest, callback As AsyncCallback, asyncState As Object) As IAsyncResult Implements TradeDeskWSSoap.BeginPostAuthorizedData
        Return Completed(Function() PostAuthorizedData(request), callback, asyncState)
    End Function
    Public Function EndPostAuthorizedData(r As IAsyncResult) As PostAuthorizedDataResponse Implements TradeDeskWSSoap.EndPostAuthorizedData
        Return Result(r)
    End Function
#End Region
End Class
