Namespace Data

    <Serializable()> Public Class TickRequest
        Inherits Abstracts.BaseAbstract

    End Class

End Namespace
