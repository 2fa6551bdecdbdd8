Namespace Provider

    ''' <summary>
    ''' A group of background services a provider runs on one worker, with the pause the group
    ''' takes when a service asks for one (RateLimit, not below RateLimitMin).
    ''' </summary>
    <Serializable()> Public Class ProviderServicesMap

        Private _IsRunning As Boolean

        Public Property Services As New List(Of ProviderServicesMapDetail)
        Public Property RateLimit As TimeSpan
        Public Property RateLimitMin As TimeSpan
        Public Property RateLimitIsEditable As Boolean = True

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return _IsRunning
            End Get
        End Property

        Public Sub StartIfNotRunning()
            _IsRunning = True
        End Sub

        Public Sub StartServicesIfNotRunning()
            Services.Where(Function(s) s IsNot Nothing).ToList.ForEach(Sub(s) s.StartIfNotRunning())
        End Sub

        ''' <summary>
        ''' Pauses the worker for the group's rate limit (at least RateLimitMin). A service's own
        ''' rate limit is not waited for here: CanExecute passes the service over until it is due.
        ''' </summary>
        Public Sub SleepIfRequired(Service As ProviderServicesMapDetail)
            Dim pause = RateLimit
            If pause < RateLimitMin Then pause = RateLimitMin
            If pause > TimeSpan.Zero Then Threading.Thread.Sleep(pause)
        End Sub

        ''' <summary>Starts every service of the group over.</summary>
        Public Sub Restart()
            _IsRunning = True
            Services.Where(Function(s) s IsNot Nothing).ToList.ForEach(Sub(s) s.Restart())
        End Sub

    End Class

End Namespace
