Namespace Data

    <Serializable()> Public Class AverageTrueRangeRequest
        Inherits Abstracts.BaseAbstract

    End Class

End Namespace
