Namespace Data

    <Serializable()> Public Class Tick
        Inherits Abstracts.BaseAbstract

    End Class

End Namespace
