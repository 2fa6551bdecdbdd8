Namespace Arguments

    ''' <summary>
    ''' Starts a continuous analysis: the add-in object that processes it (Processor, an
    ''' IRequestContinuousAnalysis) and the inputs by strategy it processes on each pass.
    ''' </summary>
    Public Class ContinuousAnalysisRequest
        Inherits ContinuousAnalysisKey

        Public Property Processor As Object
        Public Property Input As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Addin.InputBase)
        ''' <summary>The analysis stops when no one asked for it (its state) for this long.</summary>
        Public Property TimeOut As TimeSpan = TimeSpan.FromMinutes(5)
        ''' <summary>The shortest time between two passes.</summary>
        Public Property Frequency As TimeSpan = TimeSpan.FromSeconds(1)
        ''' <summary>Set to stop the analysis after its current pass.</summary>
        Public Property IsCancelled As Boolean
        Public Property LastRequested As DateTime = Now
        Public Property LastActivityStart As DateTime

        Public Sub TimeStampRequest()
            LastRequested = Now
        End Sub

        Public Sub TimeStampActivityStart()
            LastActivityStart = Now
        End Sub

        Public Function IsTimedOut() As Boolean
            Return Now - LastRequested > TimeOut
        End Function

        ''' <summary>Waits out the rest of Frequency since the pass started.</summary>
        Public Sub SleepIfNeed()
            Dim wait = Frequency - (Now - LastActivityStart)
            If wait > TimeSpan.Zero Then Threading.Thread.Sleep(wait)
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(Key As String, StrategyID As String)
            MyBase.New(Key, StrategyID)
        End Sub

    End Class

End Namespace
