Namespace Data

    <Serializable()> Public Class AverageTrueRange
        Inherits Abstracts.BaseAbstract

    End Class

End Namespace
