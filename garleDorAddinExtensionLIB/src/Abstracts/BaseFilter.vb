Namespace Abstracts

    <Serializable()> Public Class BaseFilter
        Inherits BaseAbstract

    End Class

End Namespace
