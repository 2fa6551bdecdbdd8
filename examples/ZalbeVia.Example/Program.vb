''' <summary>
''' GETs the URL given on the command line, then POSTs a small form to it, and prints both replies.
''' Usage: mono ZalbeVia.Example.exe http://127.0.0.1:8080/
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        If args.Length <> 1 Then
            Console.WriteLine("Usage: ZalbeVia.Example <url>")
            Return
        End If
        Using w As New HttpHelperSync
            Print("GET", w.GetStringSync(New Uri(args(0))))
            Dim d As New DataPostArguments With {.URL = New Uri(args(0)), .ContentType = "application/x-www-form-urlencoded"}
            d.FormVariables("text") = "hello from garleDor"
            Print("POST", w.UploadStringSync(d))
        End Using
    End Sub
    Private Sub Print(ByVal what As String, ByVal e As DataCompletedEventArgs)
        If e.Error Is Nothing Then
            Console.WriteLine("{0}: {1}", what, e.Result)
        Else
            Console.WriteLine("{0} failed: {1}", what, e.Error.Message)
        End If
    End Sub
End Module
