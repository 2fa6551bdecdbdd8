Namespace Addin

    ''' <summary>
    ''' The program's monitor for add-ins (e.garleDor.Monitor): event log, benchmarks, notifications,
    ''' the system state and the event subscription of remote clients.
    ''' </summary>
    Public Class AddInMonitorApplication : Inherits AddInApplicationBase : Implements Interfaces.IAddInMonitorInterface, Interfaces.LinxMonitor

        Public Sub New()
        End Sub

        Public Sub New(Master As Object)
            MyBase.New(Master)
        End Sub

        Protected Overrides ReadOnly Property ApplicationName As String
            Get
                Return "Monitor"
            End Get
        End Property

        ''' <summary>
        ''' Host is cast on each read, so every forwarding member below throws InvalidCastException
        ''' when the program's part lacks IAddInMonitorInterface.
        ''' </summary>
        Private ReadOnly Property Contract As Interfaces.IAddInMonitorInterface
            Get
                Return CType(Host, Interfaces.IAddInMonitorInterface)
            End Get
        End Property

        ''' <summary>
        ''' LogEvent and LogNotification only forward. This class holds no copy of what they pass,
        ''' so GetLAllLogEvents reads back whatever the program itself stored.
        ''' </summary>
        Public Sub LogEvent(e As Abstracts.LogEvent) Implements Interfaces.IAddInMonitorInterface.LogEvent
            Contract.LogEvent(e)
        End Sub

        Public Sub LogNotification(e As NotificationOutputItem) Implements Interfaces.IAddInMonitorInterface.LogNotification
            Contract.LogNotification(e)
        End Sub

        Public Sub StartBenchmark(e As Abstracts.Benchmark) Implements Interfaces.IAddInMonitorInterface.StartBenchmark
            Contract.StartBenchmark(e)
        End Sub

        ''' <summary>
        ''' This takes only a key, where StartBenchmark takes a Benchmark object. StopBenchmark
        ''' takes the same kind of key.
        ''' </summary>
        Public Sub StartBenchmarkSimple(UniqueKey As String) Implements Interfaces.IAddInMonitorInterface.StartBenchmarkSimple
            Contract.StartBenchmarkSimple(UniqueKey)
        End Sub

        Public Sub StopBenchmark(UniqueKey As String) Implements Interfaces.IAddInMonitorInterface.StopBenchmark
            Contract.StopBenchmark(UniqueKey)
        End Sub

        Public Sub StopAllBenchmarks() Implements Interfaces.IAddInMonitorInterface.StopAllBenchmarks
            Contract.StopAllBenchmarks()
        End Sub

        Public Sub ClearBenchmarks() Implements Interfaces.IAddInMonitorInterface.ClearBenchmarks
            Contract.ClearBenchmarks()
        End Sub

        Public Sub ClearLogEvents() Implements Interfaces.IAddInMonitorInterface.ClearLogEvents
            Contract.ClearLogEvents()
        End Sub

        Public Function GetSystemStateSummary() As Response.GenericResponse(Of Abstracts.SystemStateReport) Implements Interfaces.IAddInMonitorInterface.GetSystemStateSummary
            Return Contract.GetSystemStateSummary()
        End Function

        ''' <summary>Every event the program logged.</summary>
        Public Function GetLAllLogEvents() As Response.GenericResponse(Of List(Of Abstracts.LogEvent))
            ' This member is not in the contract, so it goes by name and CType checks the result.
            ' A wrong type throws InvalidCastException, and Nothing comes back as Nothing. The
            ' spelling must match the program's member exactly.
            Return CType(Host.GetLAllLogEvents(), Response.GenericResponse(Of List(Of Abstracts.LogEvent)))
        End Function

        ''' <summary>
        ''' The method is Overridable and implements two interfaces. An override therefore changes
        ''' the behaviour both for add-ins using the contract and for clients using
        ''' LinxServerClientRegistrationInterface.
        ''' </summary>
        Public Overridable Function SubscribeToEvents() As Response.GenericResponse(Of Boolean) Implements Interfaces.IAddInMonitorInterface.SubscribeToEvents, Interfaces.LinxServerClientRegistrationInterface.SubscribeToEvents
            Return Contract.SubscribeToEvents()
        End Function

        ''' <summary>
        ''' Override this together with SubscribeToEvents, so that subscribing and unsubscribing
        ''' stay paired for both interfaces.
        ''' </summary>
        Public Overridable Function UnSubscribeToEvents() As Response.GenericResponse(Of Boolean) Implements Interfaces.IAddInMonitorInterface.UnSubscribeToEvents, Interfaces.LinxServerClientRegistrationInterface.UnSubscribeToEvents
            Return Contract.UnSubscribeToEvents()
        End Function

    End Class

End Namespace
