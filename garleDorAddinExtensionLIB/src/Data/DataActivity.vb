Namespace Data

    <Serializable()> Public Class DataActivity
        Inherits Abstracts.BaseAbstract

    End Class

End Namespace
