Namespace Abstracts

    <Serializable()> Public Class TimeZone
        Inherits BaseAbstract

    End Class

End Namespace
