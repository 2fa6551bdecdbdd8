Namespace Abstracts

    <Serializable()> Public Class RangeOfItemsRequest
        Inherits BaseAbstract

        Public Enum EnumType
            All
            First
            Last
        End Enum

    End Class

End Namespace
