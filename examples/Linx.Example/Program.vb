Imports System.Configuration
Imports garleDor.Abstracts
Imports garleDor.Linx.API.Configuration

''' <summary>
''' Starts the Linx host as garleDor does (008's LinxApplication) and drives it from a LinxClient
''' on this machine: ping, the add-in paths, the event subscription and one order event.
''' </summary>
Module Program

    Function Main() As Integer
        ' Add-ins are looked for in an Addins folder next to the running program.
        Dim addinFolder = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Addins")
        Dim master As New ExampleMaster(addinFolder)
        Dim host = master.Applications.Linx.Host
        With host.Configuration
            .Master = master
            .Host = ConfigurationManager.AppSettings("LinxHost")
            ' The binding type name comes from the LinxBindingType app setting. Enum.Parse throws
            ' when the setting is missing or names no member of EnumBindingType.
            .BindingType = CType([Enum].Parse(GetType(LinxServiceConfigurationBase.EnumBindingType), ConfigurationManager.AppSettings("LinxBindingType")), LinxServiceConfigurationBase.EnumBindingType)
        End With
        ' Services must be started before the client makes any of the calls below.
        host.StartServices()

        Dim client As New garleDor.Linx.Client.LinxClient
        ' The client gets the same host and binding as the service, so it talks to this same
        ' process.
        client.Configuration.Host = host.Configuration.Host
        client.Configuration.BindingType = host.Configuration.BindingType

        Console.WriteLine("SystemInfo service: " & client.Services.GetSystemInfoServiceState().Data.ToString())
        Dim paths = client.SystemInfo.GetAddinDllPaths().Data
        Console.WriteLine("Add-ins in " & addinFolder & ": " & paths.Count)
        paths.ForEach(Sub(path) Console.WriteLine("  " & path))

        ' The OnOrderPlacedEvent handler sets this event, and Main waits on it below.
        Dim received As New Threading.ManualResetEvent(False)
        AddHandler client.OnOrderPlacedEvent, Sub(e)
                                                  Console.WriteLine("Order placed: " & e.Data.ItemGUID)
                                                  received.Set()
                                              End Sub
        Console.WriteLine("Subscribed: " & client.Monitor.SubscribeToEvents().Data.ToString())
        ' This runs after the subscription, so the host has a listener and sends the order placed
        ' event.
        master.OrderPlaced(New OrderList)

        ' The program waits at most 10 seconds. The exit code is 0 if the event arrived and 1
        ' otherwise.
        Dim ok = received.WaitOne(TimeSpan.FromSeconds(10))
        ' The client's monitor channel is aborted before the host's services stop.
        CType(client.Monitor, ServiceModel.IClientChannel).Abort()
        host.StopServices()
        Return If(ok, 0, 1)
    End Function

End Module
