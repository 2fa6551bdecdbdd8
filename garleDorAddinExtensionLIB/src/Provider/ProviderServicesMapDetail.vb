Namespace Provider

    ''' <summary>
    ''' One service a provider runs in the background (quotes, positions ...): how many items one
    ''' request may carry, the least time between two runs, and which chunk of the items is next
    ''' (Interval, advanced by IncrementInterval).
    ''' </summary>
    <Serializable()> Public Class ProviderServicesMapDetail

        Public Enum EnumRunState
            Stopped = 0
            Running
            WaitForPreviousJobsToEnd
        End Enum

        Private _LastRun As Date = Date.MinValue

        Public Sub New()
        End Sub

        Public Sub New(Service As ProviderBase.EnumProviderServices)
            Me.Service = Service
        End Sub

        Public Sub New(Service As ProviderBase.EnumProviderServices, MaximumItemsPerRequest As Integer)
            Me.Service = Service
            Me.MaximumItemsPerRequest = Math.Max(1, MaximumItemsPerRequest)
        End Sub

        Public Property Service As ProviderBase.EnumProviderServices
        Public Property MaximumItemsPerRequest As Integer = 1
        ''' <summary>The chunk of the items the next request carries (0 is the first).</summary>
        Public Property Interval As Integer
        Public Property RateLimit As TimeSpan
        Public Property Disabled As Boolean
        ''' <summary>The key of a provider's own service (Request_Any_Custom_Service).</summary>
        Public Property CustomServiceKey As String
        Public Property RunState As EnumRunState

        ''' <summary>Moves to the next chunk, back to the first after the last of NumberOfIntervals.</summary>
        Public Sub IncrementInterval(NumberOfIntervals As Integer)
            If NumberOfIntervals <= 1 Then
                Interval = 0
            Else
                Interval = (Interval + 1) Mod NumberOfIntervals
            End If
        End Sub

        Public Sub StartIfNotRunning()
            If RunState = EnumRunState.Stopped Then RunState = EnumRunState.Running
        End Sub

        ''' <summary>
        ''' True when the service may run now: it is running, not disabled, and its rate limit has
        ''' passed since its last run. A service that is not due yet is passed over (False at once).
        ''' </summary>
        Public Function CanExecute() As Boolean
            If Disabled OrElse RunState <> EnumRunState.Running Then Return False
            If Date.UtcNow - _LastRun < RateLimit Then Return False
            _LastRun = Date.UtcNow
            Return True
        End Function

        ''' <summary>True when the request ended in a way that calls for a pause (busy, an error, a failure).</summary>
        Public Function RequiresSleep(Status As ProviderDataResponseStatus.EnumResponseStatus) As Boolean
            Select Case Status
                Case ProviderDataResponseStatus.EnumResponseStatus.Busy, ProviderDataResponseStatus.EnumResponseStatus.Error,
                     ProviderDataResponseStatus.EnumResponseStatus.Error_Connecting_Server, ProviderDataResponseStatus.EnumResponseStatus.Exception,
                     ProviderDataResponseStatus.EnumResponseStatus.ProcessingError, ProviderDataResponseStatus.EnumResponseStatus.Request_Failed
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>Starts over: the first chunk, and the rate limit counted from now.</summary>
        Public Sub Restart()
            Interval = 0
            _LastRun = Date.UtcNow
            RunState = EnumRunState.Running
        End Sub

    End Class

End Namespace
