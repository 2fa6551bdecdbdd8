' Stand-in for the vendor's TradeDeskWS SOAP server: hosts TradeDeskWSService with BasicHttpBinding
' at http://<host>:<port>/ws/TradeDeskWS.asmx, the path the clients of 003 and 008 call.

Public Class TradeDeskWSHost

    ''' <summary>The address the clients build: {host}/ws/TradeDeskWS.asmx.</summary>
    Public Shared Function GetAddress(Host As String, Port As Integer) As Uri
        Return New Uri(String.Format("http://{0}:{1}/ws/TradeDeskWS.asmx", Host, Port))
    End Function

    ''' <summary>Opens the service on Host:Port, serving the files of Folder; Close the host to stop it.</summary>
    Public Shared Function Open(Folder As String, Host As String, Port As Integer) As ServiceHost
        Dim h As New ServiceHost(New TradeDeskWSService(Folder), GetAddress(Host, Port))
        h.AddServiceEndpoint(GetType(TradeDeskWSSoap), New BasicHttpBinding(), "")
        ' Mono sends even a FaultException as an internal error unless exception details are included.
        h.Description.Behaviors.Find(Of Description.ServiceDebugBehavior)().IncludeExceptionDetailInFaults = True
        h.Open()
        Return h
    End Function
End Class

Public Module Program

    ''' <summary>
    ''' TradeDeskWS.Server FOLDER [HOST [PORT]]: serves the files of FOLDER on HOST (default
    ''' 127.0.0.1) and PORT (default 8080) until Enter is pressed.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Usage: TradeDeskWS.Server FOLDER [HOST [PORT]]")
            Return 1
        End If
        Dim host As String = If(args.Length > 1, args(1), "127.0.0.1")
        Dim port As Integer = If(args.Length > 2, CInt(args(2)), 8080)
        Dim h As ServiceHost = TradeDeskWSHost.Open(args(0), host, port)
        Console.WriteLine("TradeDeskWS stand-in at {0}, serving {1}. Press Enter to stop.", TradeDeskWSHost.GetAddress(host, port), Path.GetFullPath(args(0)))
        Console.ReadLine()
        h.Close()
        Return 0
    End Function
End Module
