Imports SylaTro.Communications.ZalbeVia

''' <summary>
''' HttpHelper and HttpHelperSync against an HttpListener on 127.0.0.1.
''' </summary>
Public Class HttpHelperTests
    ''' <summary>
    ''' A context that never runs what is posted to it, like a UI thread that is blocked waiting.
    ''' </summary>
    Private Class BlockedContext
        Inherits Threading.SynchronizationContext
        ''' <summary>
        ''' Post drops the callback, so anything posted back to this context never runs.
        ''' GetStringSync must therefore finish without it.
        ''' </summary>
        Public Overrides Sub Post(ByVal d As Threading.SendOrPostCallback, ByVal state As Object)
        End Sub
    End Class

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the operating system pick a free port. The listener is stopped so the port
        ' can then be bound by the caller.
        Dim t As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        t.Start()
        Dim port As Integer = CType(t.LocalEndpoint, Net.IPEndPoint).Port
        t.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Serves one request with respond, which returns the reply's body, or Nothing for no reply.
    ''' </summary>
    Private Shared Function Serve(ByVal respond As Func(Of Net.HttpListenerRequest, String), ByRef url As Uri) As Net.HttpListener
        ' HttpListener prefixes must end with a slash, and each call gets its own port.
        url = New Uri(String.Format("http://127.0.0.1:{0}/feed/", FreePort()))
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add(url.AbsoluteUri)
        listener.Start()
        ' One request is served on a pool thread so the test thread stays free to make the
        ' blocking call.
        Threading.Tasks.Task.Run(
            Sub()
                Dim c As Net.HttpListenerContext = listener.GetContext()
                Dim reply As String = respond(c.Request)
                ' With no reply the response is never closed, so the client waits until its own
                ' deadline; the timeout test relies on this.
                If reply Is Nothing Then Return
                Dim b As Byte() = Text.Encoding.UTF8.GetBytes(reply)
                c.Response.OutputStream.Write(b, 0, b.Length)
                ' Closing the response ends it, so the client receives the complete body.
                c.Response.Close()
            End Sub)
        Return listener
    End Function

    <Xunit.Fact>
    Public Sub GetReturnsTheBodyWhileTheCallingThreadIsBlocked()
        Dim url As Uri = Nothing
        ' The current context is kept so the Finally can restore it for whatever runs next on this
        ' thread.
        Dim before As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Using listener As Net.HttpListener = Serve(Function(r) "<rss>news</rss>", url), w As New HttpHelperSync
            Threading.SynchronizationContext.SetSynchronizationContext(New BlockedContext)
            Try
                Dim e As DataCompletedEventArgs = w.GetStringSync(url, "s")
                Xunit.Assert.Null(e.Error)
                Xunit.Assert.Equal("<rss>news</rss>", e.Result)
                ' The user state passed to the call comes back unchanged in the result.
                Xunit.Assert.Equal("s", e.UserState)
            Finally
                Threading.SynchronizationContext.SetSynchronizationContext(before)
            End Try
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub PostSendsTheDataFormHeadersAndMethod()
        Dim url As Uri = Nothing
        Dim seen As String = Nothing
        Dim respond = Function(r As Net.HttpListenerRequest)
                          Using s As New IO.StreamReader(r.InputStream)
                              seen = String.Join("|", r.HttpMethod, r.ContentType, r.Headers("X-Key"), s.ReadToEnd)
                          End Using
                          Return "ok"
                      End Function
        Using listener As Net.HttpListener = Serve(respond, url), w As New HttpHelperSync
            Dim d As New DataPostArguments With {.URL = url, .Data = "a=1", .ContentType = "application/x-www-form-urlencoded", .State = 7}
            d.FormVariables("b") = "x y&z"
            d.Header("X-Key") = "k"
            Dim e As DataCompletedEventArgs = w.UploadStringSync(d)
            Xunit.Assert.Equal("ok", e.Result)
            Xunit.Assert.Equal(7, e.UserState)
            ' The form variable is appended to Data after an ampersand, with its value
            ' percent-encoded (a space becomes %20 and & becomes %26). The header and the POST
            ' method arrive as given.
            Xunit.Assert.Equal("POST|application/x-www-form-urlencoded|k|a=1&b=x%20y%26z", seen)
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub AnUnreachablePortComesBackAsAnError()
        Dim h As New HttpHelper
        Dim raised As DataCompletedEventArgs = Nothing
        AddHandler h.DataStringCompleted, Sub(sender, e) raised = e
        ' A fresh free port with nothing listening, so the connection is refused.
        h.DownloadStringAsync(New Uri(String.Format("http://127.0.0.1:{0}/", FreePort())), "s")
        Dim until As Date = Now.AddSeconds(10)
        ' DownloadStringAsync returns at once, so IsBusy is polled for up to 10 seconds while the
        ' completion arrives through the event.
        While h.IsBusy AndAlso Now < until
            Threading.Thread.Sleep(1)
        End While
        Xunit.Assert.False(h.IsBusy)
        ' The failure is delivered in the event's Error as a WebException instead of being thrown.
        Xunit.Assert.IsType(Of Net.WebException)(raised.Error)
        Xunit.Assert.Null(raised.Result)
        Xunit.Assert.Equal("s", raised.UserState)
    End Sub

    <Xunit.Fact>
    Public Sub SyncGetGivesUpAtItsDeadline()
        Dim url As Uri = Nothing
        ' The server never replies, so only the 300 ms deadline can end the call.
        Using listener As Net.HttpListener = Serve(Function(r) Nothing, url), w As New HttpHelperSync With {.TimeOutIn = TimeSpan.FromMilliseconds(300)}
            Dim started As Date = Now
            Dim e As DataCompletedEventArgs = w.GetStringSync(url)
            ' The call lasted at least the deadline and well under 5 seconds.
            Xunit.Assert.InRange((Now - started).TotalSeconds, 0.3, 5)
            Xunit.Assert.Equal("Unknown Error", e.Error.Message)
            ' After the timeout the inner helper is no longer busy, so the wrapper can be used
            ' again.
            Xunit.Assert.False(w.InnerHttpHelper.IsBusy)
        End Using
    End Sub
End Class
