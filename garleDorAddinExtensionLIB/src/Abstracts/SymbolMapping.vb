Namespace Abstracts

    <Serializable()> Public Class SymbolMapping
        Inherits BaseAbstract

    End Class

End Namespace
