Namespace Abstracts

    <Serializable()> Public Class PreparedOrder
        Inherits BaseAbstract

    End Class

End Namespace
