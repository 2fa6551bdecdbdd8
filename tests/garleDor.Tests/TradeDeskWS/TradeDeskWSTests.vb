Imports System.IO
Imports System.ServiceModel
Imports Xunit

''' <summary>
''' The LIB's TradeDeskWS client against the local stand-in of the vendor's server, on 127.0.0.1.
''' </summary>
Public Class TradeDeskWSTests
    Implements IDisposable

    Private Const VersionXML As String = "<garleDor.Abstracts.VersionInfo Version=""2.1.0.7"" ForceUpdate=""True"" />"
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
    Private ReadOnly Address As String
    Private ReadOnly Server As ServiceHost

    ''' <summary>Serves a folder holding the WPF version record on a free loopback port.</summary>
    Public Sub New()
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, Global.TradeDeskWS.Server.TradeDeskWSService.VersionWPFFile), VersionXML)
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Address = "http://127.0.0.1:" & port
        Server = Global.TradeDeskWS.Server.TradeDeskWSHost.Open(Folder, "127.0.0.1", port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Close()
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>The client as 003's MainWindow addresses it: {host}/ws/TradeDeskWS.asmx?e=ticks.</summary>
    Private Function Client() As garleDor.TradeDeskWS.TradeDeskWSSoapClient
        Return New garleDor.TradeDeskWS.TradeDeskWSSoapClient(New BasicHttpBinding(),
            New EndpointAddress(String.Format("{0}/ws/TradeDeskWS.asmx?e=" & Now.Ticks, Address)))
    End Function

    <Fact>
    Public Async Function TheRemoteVersionArrivesThroughTheAsynchronousCall() As Task
        Dim c = Client()
        Dim done As New TaskCompletionSource(Of garleDor.TradeDeskWS.GetCurrentVersionWPFCompletedEventArgs)
        AddHandler c.GetCurrentVersionWPFCompleted, Sub(s, e) done.SetResult(e)
        c.GetCurrentVersionWPFAsync()
        Dim r = Await done.Task
        Assert.Null(r.Error)
        Assert.Equal(VersionXML, r.Result)
    End Function

    <Fact>
    Public Sub TheLoginIsRefused()
        Dim c = Client()
        Assert.Equal(String.Empty, c.UserIsValidWithVersion("trader", "secret", "mac", "mac", "2.1.0.7"))
        Assert.Equal(String.Empty, c.UserIsValid("trader", "secret", "mac", "mac"))
    End Sub
End Class
