Namespace Abstracts
    ''' <summary>
    ''' What one robot pass found: whether processing may go on, why not, how many robots were
    ''' marked as trade candidates, whether trades were placed and the root handed on for routing.
    ''' Groups run in parallel and add their responses to the root's, so Add is locked.
    ''' </summary>
    Public Class RobotProcessingResponse

        Public Property [Continue] As Boolean = True
        Public Property Reasons As New List(Of String)
        Public Property RobotsMarkedAsCandidates As Integer
        Public Property HasTradesPlaced As Boolean
        Public Property RobotRoot As RobotGroupRoot

        Public Sub Add(e As RobotProcessingResponse)
            If e Is Nothing Then Exit Sub
            SyncLock Me
                Reasons.AddRange(e.Reasons)
                RobotsMarkedAsCandidates += e.RobotsMarkedAsCandidates
                HasTradesPlaced = HasTradesPlaced OrElse e.HasTradesPlaced
            End SyncLock
        End Sub

        Public Function HasRobotsMarked() As Boolean
            Return RobotsMarkedAsCandidates > 0
        End Function

        Public Function HasRobotData() As Boolean
            Return RobotRoot IsNot Nothing
        End Function

    End Class
End Namespace
