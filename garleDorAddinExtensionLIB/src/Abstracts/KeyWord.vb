Namespace Abstracts

    <Serializable()> Public Class KeyWord
        Inherits BaseAbstract

    End Class

End Namespace
