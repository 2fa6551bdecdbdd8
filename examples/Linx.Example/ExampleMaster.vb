Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Response

''' <summary>
''' The running program's part in this example: what 008's MasterApplication hands the Linx host
''' (Master.Applications.SystemInfo, .Monitor, .Messaging, .Linx), reduced to what a Linx client
''' reaches. Add-ins are the *.isl.dll files in the subfolders of AddinFolder.
''' </summary>
Public Class ExampleMaster

    ''' <summary>
    ''' Property initializers run before the constructor body, so AddinFolder is still Nothing while
    ''' ExampleApplications is built. The applications only store the master and read AddinFolder
    ''' later, when they are called.
    ''' </summary>
    Public ReadOnly Property Applications As New ExampleApplications(Me)
    Public ReadOnly Property AddinFolder As String
    ''' <summary>
    ''' Every report a client sends through ExampleMessagingApplication.SendReport is appended here.
    ''' The shown code never removes entries.
    ''' </summary>
    Public ReadOnly Property Reports As New List(Of garleDor.Arguments.DataReportArgument)

    Public Sub New(AddinFolder As String)
        Me.AddinFolder = AddinFolder
    End Sub

    ''' <summary>An order was placed: the Linx clients that subscribed hear of it, as in 008's order application.</summary>
    Public Sub OrderPlaced(order As OrderList)
        ' The event is sent only while the host reports listeners, for example after a client's
        ' Monitor.SubscribeToEvents. Without one, OrderPlaced does nothing.
        If Applications.Linx.Host.HasEventListeners Then
            Applications.Linx.Host.Send_OrderPlacedEvent(New GenericResponse(Of OrderList) With {.Data = order})
        End If
    End Sub

End Class

Public Class ExampleApplications

    ''' <summary>
    ''' There is one Linx application with one host per ExampleApplications. The Monitor application
    ''' reaches that same host through the master.
    ''' </summary>
    Public ReadOnly Property Linx As New ExampleLinxApplication
    Public ReadOnly Property SystemInfo As ExampleSystemInfoApplication
    Public ReadOnly Property Monitor As ExampleMonitorApplication
    Public ReadOnly Property Messaging As ExampleMessagingApplication

    Public Sub New(m As ExampleMaster)
        ' Each application keeps the same master. This lets SystemInfo read AddinFolder, Monitor
        ' reach Linx.Host, and Messaging add to Reports.
        SystemInfo = New ExampleSystemInfoApplication(m)
        Monitor = New ExampleMonitorApplication(m)
        Messaging = New ExampleMessagingApplication(m)
    End Sub

End Class

''' <summary>As 008's LinxApplication: one host that already knows its master.</summary>
Public Class ExampleLinxApplication
    ''' <summary>
    ''' Program sets the host's Configuration.Master to the ExampleMaster before starting its
    ''' services.
    ''' </summary>
    Public ReadOnly Property Host As New garleDor.Linx.Host.LinxHost
End Class

Public Class ExampleSystemInfoApplication
    Implements IAddInSystemInfoInterface

    Private ReadOnly Master As ExampleMaster

    Public Sub New(m As ExampleMaster)
        Master = m
    End Sub

    Public Function GetAddinDllPaths() As GenericResponse(Of List(Of String)) Implements IAddInSystemInfoInterface.GetAddinDllPaths
        Dim r As New GenericResponse(Of List(Of String))
        r.Data = New List(Of String)
        ' A missing folder yields an empty list rather than an error, so Data is never Nothing.
        If IO.Directory.Exists(Master.AddinFolder) Then
            ' GetDirectories lists only the first level of subfolders, and GetFiles without a
            ' search option does not recurse. For example, Addins\A\x.isl.dll is found, but
            ' Addins\x.isl.dll and Addins\A\B\y.isl.dll are not.
            r.Data = IO.Directory.GetDirectories(Master.AddinFolder).SelectMany(Function(d) IO.Directory.GetFiles(d, "*.isl.dll")).ToList()
        End If
        Return r
    End Function

    Public Function Ping() As BasicResponse Implements IAddInSystemInfoInterface.Ping
        ' Any reply from this call means the service is reachable. The response carries its
        ' default values.
        Return New BasicResponse
    End Function

    ' What a Linx client doesn't reach: not part of this example.
    Public Function GetApplicationPathFolder(e As garleDor.Addin.AddInSystemInfoApplication.EnumSubDirectory) As String Implements IAddInSystemInfoInterface.GetApplicationPathFolder
        Throw New NotSupportedException()
    End Function

    Public Function GetWatchFileStart(OwnerGUID As String, f As IO.FileInfo) As garleDor.IOUtil.ScriptFileWatcherReferenence Implements IAddInSystemInfoInterface.GetWatchFileStart
        Throw New NotSupportedException()
    End Function

    Public Function WatchFileStart(OwnerGUID As String, f As IO.FileInfo) As BasicResponse Implements IAddInSystemInfoInterface.WatchFileStart
        Throw New NotSupportedException()
    End Function

    Public Function WatchFileStop(OwnerGUID As String, f As IO.FileInfo) As BasicResponse Implements IAddInSystemInfoInterface.WatchFileStop
        Throw New NotSupportedException()
    End Function

    Public Function WatchFileExist(OwnerGUID As String, f As IO.FileInfo) As Boolean Implements IAddInSystemInfoInterface.WatchFileExist
        Throw New NotSupportedException()
    End Function

    Public Function WatchFileChanged(OwnerGUID As String, f As IO.FileInfo) As Boolean Implements IAddInSystemInfoInterface.WatchFileChanged
        Throw New NotSupportedException()
    End Function

End Class

Public Class ExampleMonitorApplication
    Implements IAddInMonitorInterface

    Private ReadOnly Master As ExampleMaster

    Public Sub New(m As ExampleMaster)
        Master = m
    End Sub

    Public Function SubscribeToEvents() As GenericResponse(Of Boolean) Implements IAddInMonitorInterface.SubscribeToEvents
        ' A client's subscription is forwarded to the same host whose HasEventListeners
        ' OrderPlaced checks, which is how ExampleMaster.OrderPlaced starts reaching that client.
        Return Master.Applications.Linx.Host.SubscribeToEvents
    End Function

    Public Function UnSubscribeToEvents() As GenericResponse(Of Boolean) Implements IAddInMonitorInterface.UnSubscribeToEvents
        ' Unsubscribing is forwarded to the same host, mirroring SubscribeToEvents.
        Return Master.Applications.Linx.Host.UnSubscribeToEvents
    End Function

    ' What a Linx client doesn't reach: not part of this example.
    Public Sub LogEvent(e As LogEvent) Implements IAddInMonitorInterface.LogEvent
        Throw New NotSupportedException()
    End Sub

    Public Sub LogNotification(e As garleDor.Addin.NotificationOutputItem) Implements IAddInMonitorInterface.LogNotification
        Throw New NotSupportedException()
    End Sub

    Public Sub StartBenchmark(e As Benchmark) Implements IAddInMonitorInterface.StartBenchmark
        Throw New NotSupportedException()
    End Sub

    Public Sub StartBenchmarkSimple(UniqueKey As String) Implements IAddInMonitorInterface.StartBenchmarkSimple
        Throw New NotSupportedException()
    End Sub

    Public Sub StopBenchmark(UniqueKey As String) Implements IAddInMonitorInterface.StopBenchmark
        Throw New NotSupportedException()
    End Sub

    Public Sub StopAllBenchmarks() Implements IAddInMonitorInterface.StopAllBenchmarks
        Throw New NotSupportedException()
    End Sub

    Public Sub ClearBenchmarks() Implements IAddInMonitorInterface.ClearBenchmarks
        Throw New NotSupportedException()
    End Sub

    Public Sub ClearLogEvents() Implements IAddInMonitorInterface.ClearLogEvents
        Throw New NotSupportedException()
    End Sub

    Public Function GetSystemStateSummary() As GenericResponse(Of SystemStateReport) Implements IAddInMonitorInterface.GetSystemStateSummary
        Throw New NotSupportedException()
    End Function

End Class

Public Class ExampleMessagingApplication
    Implements IAddInMessagingInterface

    Private ReadOnly Master As ExampleMaster

    Public Sub New(m As ExampleMaster)
        Master = m
    End Sub

    Public Function SendReport(e As garleDor.Arguments.DataReportArgument) As BasicResponse Implements IAddInMessagingInterface.SendReport
        ' The report is kept in the master's list, and the default response tells the caller it
        ' was accepted.
        Master.Reports.Add(e)
        Return New BasicResponse
    End Function

End Class
