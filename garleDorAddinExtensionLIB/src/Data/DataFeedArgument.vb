Namespace Data

    <Serializable()> Public Class DataFeedArgument
        Inherits Abstracts.BaseAbstract

    End Class

End Namespace
