Namespace Abstracts

    ''' <summary>A named stopwatch of the monitor: Start and Stop, the time measured, the number of runs.</summary>
    <Serializable()> Public Class Benchmark
        Inherits BaseMonitoring

        ''' <summary>
        ''' Marked not to be serialized, so a deserialized benchmark has no watch here; Start
        ''' creates a new one, and until then Elapsed reads zero.
        ''' </summary>
        <NonSerialized()> Private _Watch As New Diagnostics.Stopwatch

        Public Property Runs As Integer

        Public Sub New()
        End Sub

        Public Sub New(UniqueKey As String)
            Me.UniqueKey = UniqueKey
            Title = UniqueKey
        End Sub

        Public Sub Start()
            If _Watch Is Nothing Then _Watch = New Diagnostics.Stopwatch
            ' Runs counts every Start, including a Start made while the watch is still running.
            Runs += 1
            ' Restart zeroes the time, so Elapsed holds only the latest run and not a total. For
            ' example, runs of 5 ms and then 3 ms show 3 ms with Runs at 2.
            _Watch.Restart()
        End Sub

        Public Sub [Stop]()
            If _Watch IsNot Nothing Then _Watch.Stop()
        End Sub

        Public ReadOnly Property Elapsed As TimeSpan
            Get
                ' While the watch is running, this reads the time so far.
                Return If(_Watch Is Nothing, TimeSpan.Zero, _Watch.Elapsed)
            End Get
        End Property

        Public Overrides Function GetSystemStateReportItem() As SystemStateReportItem
            ' The report line gives the latest run in milliseconds, with Runs as its child line.
            Dim r = New SystemStateReportItem(Title, Elapsed.TotalMilliseconds & " ms")
            r.Add(New SystemStateReportItem("Runs", Runs))
            Return r
        End Function

    End Class

End Namespace
