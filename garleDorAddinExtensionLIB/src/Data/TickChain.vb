Namespace Data

    <Serializable()> Public Class TickChain
        Inherits Abstracts.BaseAbstract

    End Class

End Namespace
