Namespace Data

    ''' <summary>A thread-safe queue that keeps at most Limit items: adding beyond it drops the oldest.</summary>
    Public Class LimitedConcurrentQueue(Of T)
        Inherits System.Collections.Concurrent.ConcurrentQueue(Of T)

        Public Property Limit As Integer

        Public Sub New()
        End Sub

        Public Sub New(Limit As Integer)
            Me.Limit = Limit
        End Sub

        Public Shadows Sub Enqueue(item As T)
            MyBase.Enqueue(item)
            Dim dropped As T = Nothing
            Do While Limit > 0 AndAlso Count > Limit AndAlso TryDequeue(dropped)
            Loop
        End Sub

    End Class

End Namespace
