Namespace Arguments

    ''' <summary>
    ''' A request for the recent stream of a symbol's quotes: at most QueueLimit items, kept for
    ''' PurgeTimeOut after the last request.
    ''' </summary>
    <Serializable()> Public Class Level2StreamingSnapShotRequest
        Inherits Abstracts.BaseAbstract

        Public Property Symbol As String
        Public Property QueueLimit As Integer
        Public Property PurgeTimeOut As TimeSpan
        ''' <summary>How many price levels of the book are wanted.</summary>
        Public Property Depth As Integer
        ''' <summary>How often the book is sampled.</summary>
        Public Property Frequency As TimeSpan

    End Class

End Namespace
