Imports System.Net
Imports System.ComponentModel
''' <summary>
''' Settings for one request. Unless changed, it sends and accepts XML with GET.
''' </summary>
Public Class DataArguments
    Public Header As New WebHeaderCollection
    Public State As Object
    Public Data As String
    Public ContentType As String = "application/xml"
    Public Accept As String = "application/xml"
    Public URL As Uri
    Public HttpMethod As String = "GET"
    Public UseWebclient As Boolean
End Class
Public Class DataPostArguments
    Inherits DataArguments
    Public FormVariables As New Dictionary(Of String, String)
    Public Sub New()
        MyBase.New()

        ' Set after the base constructor so it replaces the base default of GET.
        Me.HttpMethod = "POST"
    End Sub

End Class
Public Class DataCompletedEventArgs
    Inherits AsyncCompletedEventArgs
    Public Sub New(ByVal e As UploadStringCompletedEventArgs)
        MyBase.New(e.Error, e.Cancelled, e.UserState)
        Try

            ' WebClient's Result throws when the call failed or was cancelled. This check
            ' covers the error case, and the Catch covers a cancelled call.
            If e.Error Is Nothing Then
                Result = e.Result
            End If
        Catch ex As Exception
            Console.Write(ex.Message)
        End Try

    End Sub
    Public Sub New(ByVal e As DownloadStringCompletedEventArgs)
        MyBase.New(e.Error, e.Cancelled, e.UserState)
        Try

            If e.Error Is Nothing Then
                Result = e.Result
            End If
        Catch ex As Exception
            Console.Write(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a result from an exception without a WebClient event.
    ''' </summary>
    Public Sub New(ByVal e As Exception, ByVal iCancelled As Boolean, ByVal state As Object)
        MyBase.New(e, iCancelled, state)
    End Sub
    Public Result As String
    Private _e As OpenReadCompletedEventArgs
End Class
''' <summary>
''' Sends one request at a time through its WebClient and raises DataStringCompleted when it
''' ends, on success and on failure, before IsBusy clears. The WebClient is started with no
''' SynchronizationContext, so its completion runs on the thread pool and a caller that blocks
''' its own thread (see HttpHelperSync) still sees it.
''' AltProcessorPage and HostSource name the host's relay page; requests go straight to their
''' URL whatever they hold.
''' </summary>
Public Class HttpHelper
    Implements IDisposable
    Public Event DataStringCompleted(ByVal sender As Object, ByVal e As DataCompletedEventArgs)
    Private WithEvents _InnerClient As New WebClient With {.Encoding = Text.Encoding.UTF8}
    Private _IsBusy As Boolean
    Public Property AltProcessorPage As String
    Public Property HostSource As Uri

    Public ReadOnly Property InnerClient() As WebClient
        Get
            Return _InnerClient
        End Get
    End Property
    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return Threading.Volatile.Read(_IsBusy)
        End Get
    End Property
    ''' <summary>
    ''' Gives up the pending request: it is cancelled, its completion is not raised, and the next
    ''' request goes through a new WebClient.
    ''' </summary>
    Public Sub ReleaseIsBusy()
        If IsBusy Then
            Dim c As WebClient = _InnerClient
            _InnerClient = New WebClient With {.Encoding = Text.Encoding.UTF8}
            c.CancelAsync()
        End If
        Threading.Volatile.Write(_IsBusy, False)
    End Sub

    Public Sub DownloadStringAsync(ByVal URL As Uri, ByVal state As Object)
        DownloadStringAsync(URL, state, Nothing)
    End Sub
    Public Sub DownloadStringAsync(ByVal URL As Uri, ByVal state As Object, ByVal h As WebHeaderCollection)
        Start(New DataArguments With {.URL = URL, .State = state, .Header = h, .Accept = Nothing})
    End Sub
    ''' <summary>
    ''' GET that accepts XML like any DataArguments; Simple sends only the given headers.
    ''' </summary>
    Public Sub DownloadStringAsyncRequest(ByVal URL As Uri, ByVal state As Object, ByVal h As WebHeaderCollection, ByVal Simple As Boolean)
        Dim d As New DataArguments With {.URL = URL, .State = state, .Header = h}
        If Simple Then d.Accept = Nothing
        Start(d)
    End Sub
    Public Sub UploadStringAsync(ByVal d As DataPostArguments)
        Start(d)
    End Sub
    Public Sub UploadStringAsync(ByVal URL As Uri, ByVal data As String, ByVal state As Object, ByVal h As WebHeaderCollection)
        Start(New DataPostArguments With {.URL = URL, .Data = data, .State = state, .Header = h})
    End Sub

    ''' <summary>
    ''' The form variables follow Data in the body. GET and HEAD carry the body in the query.
    ''' </summary>
    Private Sub Start(ByVal d As DataArguments)
        Dim body As String = d.Data
        Dim p As DataPostArguments = TryCast(d, DataPostArguments)
        If p IsNot Nothing AndAlso p.FormVariables.Count > 0 Then
            Dim form As String = String.Join("&", p.FormVariables.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value)))
            body = If(String.IsNullOrEmpty(body), form, body & "&" & form)
        End If
        Dim method As String = d.HttpMethod.ToUpperInvariant
        Dim asGet As Boolean = method = "GET" OrElse method = "HEAD"
        Threading.Volatile.Write(_IsBusy, True)
        Dim context As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Try
            Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
            Dim headers As New WebHeaderCollection
            If Not asGet AndAlso d.ContentType <> Nothing Then headers(HttpRequestHeader.ContentType) = d.ContentType
            If d.Accept <> Nothing Then headers(HttpRequestHeader.Accept) = d.Accept
            If d.Header IsNot Nothing Then
                For Each k As String In d.Header.AllKeys
                    headers(k) = d.Header(k)
                Next
            End If
            _InnerClient.Headers = headers
            If asGet Then
                Dim u As New UriBuilder(d.URL)
                If Not String.IsNullOrEmpty(body) Then u.Query = If(u.Query.Length > 1, u.Query.Substring(1) & "&", "") & body
                _InnerClient.DownloadStringAsync(u.Uri, d.State)
            Else
                _InnerClient.UploadStringAsync(d.URL, method, If(body, ""), d.State)
            End If
        Catch ex As Exception
            Finish(New DataCompletedEventArgs(ex, False, d.State))
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(context)
        End Try
    End Sub
    Private Sub _InnerClient_DownloadStringCompleted(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs) Handles _InnerClient.DownloadStringCompleted
        Finish(New DataCompletedEventArgs(e))
    End Sub
    Private Sub _InnerClient_UploadStringCompleted(ByVal sender As Object, ByVal e As UploadStringCompletedEventArgs) Handles _InnerClient.UploadStringCompleted
        Finish(New DataCompletedEventArgs(e))
    End Sub
    Private Sub Finish(ByVal e As DataCompletedEventArgs)
        Try
            RaiseEvent DataStringCompleted(Me, e)
        Finally
            Threading.Volatile.Write(_IsBusy, False)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _InnerClient.Dispose()
    End Sub
End Class
