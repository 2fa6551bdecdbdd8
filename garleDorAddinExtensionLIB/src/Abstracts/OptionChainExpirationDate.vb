Namespace Abstracts

    <Serializable()> Public Class OptionChainExpirationDate
        Inherits BaseAbstract

    End Class

End Namespace
