Imports garleDor.Abstracts
Imports garleDor.Linx.Client
Imports Linx.Example
Imports Xunit

Namespace Linx

    ''' <summary>
    ''' The Linx host (006) started as garleDor starts it, with the example's program as its master,
    ''' and a LinxClient (005) on this machine.
    ''' </summary>
    Public Class LinxTests

        ' Test settings: the host listens on this machine, a base port per test.
        Private Const TestHost As String = "127.0.0.1"

        Private Shared Function StartHost(port As Integer, addinFolder As String) As ExampleMaster
            Dim master As New ExampleMaster(addinFolder)
            With master.Applications.Linx.Host.Configuration
                .Master = master
                .Host = TestHost & ":" & port
            End With
            master.Applications.Linx.Host.StartServices()
            Return master
        End Function

        ''' <summary>
        ''' The client takes the host's own address string, so both sides agree on it.
        ''' </summary>
        Private Shared Function Connect(master As ExampleMaster) As LinxClient
            Dim client As New LinxClient
            client.Configuration.Host = master.Applications.Linx.Host.Configuration.Host
            Return client
        End Function

        <Fact>
        Public Sub AClientPingsListsAddinsAndHearsOfAPlacedOrder()
            ' Makes a unique temp folder holding a garleDor subfolder with an empty add-in dll,
            ' which the host must report as its only add-in path.
            Dim addins = IO.Path.Combine(IO.Path.GetTempPath(), "linx-addins-" & Guid.NewGuid.ToString("N"))
            IO.Directory.CreateDirectory(IO.Path.Combine(addins, "garleDor"))
            Dim addin = IO.Path.Combine(addins, "garleDor", "garleDor_Basic_Addin.isl.dll")
            IO.File.WriteAllBytes(addin, {})
            Dim master = StartHost(19100, addins)
            Dim client = Connect(master)
            Try
                Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, client.Services.GetSystemInfoServiceState().Data)
                Assert.Equal({addin}, client.SystemInfo.GetAddinDllPaths().Data)

                Dim placed As OrderEventWaiter = New OrderEventWaiter
                ' The event comes back asynchronously, so the handler only records it and the test
                ' waits on the signal. Subscribing before OrderPlaced is what lets the event reach
                ' the client.
                AddHandler client.OnOrderPlacedEvent, Sub(e) placed.Receive(e.Data)
                Assert.True(client.Monitor.SubscribeToEvents().Data)
                Dim order As New OrderList
                master.OrderPlaced(order)

                ' The test waits up to 10 seconds, then matches the received order by its
                ' ItemGUID.
                Assert.True(placed.Signal.WaitOne(TimeSpan.FromSeconds(10)))
                Assert.Equal(order.ItemGUID, placed.Received.ItemGUID)
            Finally
                ' Aborting the channel, stopping the host and deleting the folder happen even when
                ' an assertion fails.
                CType(client.Monitor, ServiceModel.IClientChannel).Abort()
                master.Applications.Linx.Host.StopServices()
                IO.Directory.Delete(addins, True)
            End Try
        End Sub

        <Fact>
        Public Sub ASecondSubscriptionOfTheSameClientIsRefused()
            Dim master = StartHost(19200, IO.Path.GetTempPath())
            Dim client = Connect(master)
            Try
                Assert.True(client.Monitor.SubscribeToEvents().Data)
                Dim second = client.Monitor.SubscribeToEvents()

                ' The second subscribe returns False with errors, and the host keeps the first
                ' listener.
                Assert.False(second.Data)
                Assert.True(second.HasErrors)
                Assert.True(master.Applications.Linx.Host.HasEventListeners)
            Finally
                CType(client.Monitor, ServiceModel.IClientChannel).Abort()
                master.Applications.Linx.Host.StopServices()
            End Try
        End Sub

        <Fact>
        Public Sub AStoppedHostAnswersNoClient()
            Dim master = StartHost(19300, IO.Path.GetTempPath())
            Dim client = Connect(master)
            Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, client.Services.GetSystemInfoServiceState().Data)
            ' After the stop, the client's call returns a response that reports Stopped with
            ' errors.
            master.Applications.Linx.Host.StopServices()

            Dim state = client.Services.GetSystemInfoServiceState()

            Assert.False(master.Applications.Linx.Host.IsRunning)
            Assert.Equal(ServiceProcess.ServiceControllerStatus.Stopped, state.Data)
            Assert.True(state.HasErrors)
        End Sub

        ''' <summary>
        ''' Received is set before Signal, so a thread released by the signal sees the order.
        ''' </summary>
        Private Class OrderEventWaiter
            Public ReadOnly Signal As New Threading.ManualResetEvent(False)
            Public Received As OrderList
            Public Sub Receive(o As OrderList)
                Received = o
                Signal.Set()
            End Sub
        End Class

    End Class

End Namespace
