Namespace Interfaces

    ''' <summary>
    ''' The monitoring services (event log, benchmarks, system state) the running program offers add-ins; 008's MonitorApplication implements it.
    ''' </summary>
    Public Interface IAddInMonitorInterface

        Sub LogEvent(e As Abstracts.LogEvent)
        Sub LogNotification(e As Addin.NotificationOutputItem)
        Sub StartBenchmark(e As Abstracts.Benchmark)
        Sub StartBenchmarkSimple(UniqueKey As String)
        Sub StopBenchmark(UniqueKey As String)
        Sub StopAllBenchmarks()
        Sub ClearBenchmarks()
        Sub ClearLogEvents()
        Function GetSystemStateSummary() As Response.GenericResponse(Of Abstracts.SystemStateReport)
        Function SubscribeToEvents() As Response.GenericResponse(Of Boolean)
        Function UnSubscribeToEvents() As Response.GenericResponse(Of Boolean)
    End Interface

End Namespace
