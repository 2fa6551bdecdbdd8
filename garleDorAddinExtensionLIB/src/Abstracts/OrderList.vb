Namespace Abstracts

    <Serializable()> Public Class OrderList
        Inherits OrderBase

    End Class

End Namespace
