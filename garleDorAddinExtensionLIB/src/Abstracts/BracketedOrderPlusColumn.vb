Namespace Abstracts

    <Serializable()> Public Class BracketedOrderPlusColumn
        Inherits BaseAbstract

    End Class

End Namespace
