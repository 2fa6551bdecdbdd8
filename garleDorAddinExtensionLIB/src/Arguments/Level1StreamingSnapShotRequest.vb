Namespace Arguments

    ''' <summary>
    ''' A request for the recent stream of a symbol's quotes: at most QueueLimit items, kept for
    ''' PurgeTimeOut after the last request.
    ''' </summary>
    <Serializable()> Public Class Level1StreamingSnapShotRequest
        Inherits Abstracts.BaseAbstract

        Public Property Symbol As String
        Public Property QueueLimit As Integer
        Public Property PurgeTimeOut As TimeSpan
        ''' <summary>How often the quote is sampled.</summary>
        Public Property Frequency As TimeSpan

    End Class

End Namespace
