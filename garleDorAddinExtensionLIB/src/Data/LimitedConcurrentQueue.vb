Namespace Data

    ''' <summary>
    ''' A thread-safe queue that keeps at most Limit items: adding beyond it drops the oldest. As a
    ''' streaming snapshot it is sampled at most once per Frequency and times out PurgeTimeOut
    ''' after the last request for it.
    ''' </summary>
    Public Class LimitedConcurrentQueue(Of T)
        Inherits System.Collections.Concurrent.ConcurrentQueue(Of T)

        Public Property Limit As Integer

        Public Sub New()
        End Sub

        Public Sub New(Limit As Integer)
            Me.Limit = Limit
        End Sub

        Public Property PurgeTimeOut As TimeSpan
        Public Property Frequency As TimeSpan
        Public Property LastRequested As DateTime = Now
        Public Property LastAdded As DateTime

        ''' <summary>Someone asked for the snapshot now (it doesn't time out yet).</summary>
        Public Sub TimeStampRequest()
            LastRequested = Now
        End Sub

        ''' <summary>The longest purge time any requester asked for.</summary>
        Public Sub SetMaxPurgeTimeOut(t As TimeSpan)
            PurgeTimeOut = If(t > PurgeTimeOut, t, PurgeTimeOut)
        End Sub

        ''' <summary>The largest queue any requester asked for.</summary>
        Public Sub SetMaxQueueLimit(n As Integer)
            Limit = Math.Max(Limit, n)
        End Sub

        Public Sub SetFrequency(t As TimeSpan)
            Frequency = t
        End Sub

        ''' <summary>No request came within PurgeTimeOut.</summary>
        Public Function IsTimedOut() As Boolean
            Return PurgeTimeOut > TimeSpan.Zero AndAlso Now - LastRequested > PurgeTimeOut
        End Function

        ''' <summary>Frequency has passed since the last item was added.</summary>
        Public Function FrequencyIsValid() As Boolean
            Return Now - LastAdded >= Frequency
        End Function

        ''' <summary>Adds the item, dropping the oldest beyond Limit.</summary>
        Public Sub AddAndPrune(item As T)
            Enqueue(item)
            LastAdded = Now
        End Sub

        Public Shadows Sub Enqueue(item As T)
            MyBase.Enqueue(item)
            Dim dropped As T = Nothing
            Do While Limit > 0 AndAlso Count > Limit AndAlso TryDequeue(dropped)
            Loop
        End Sub

    End Class

End Namespace
