Namespace Abstracts

    <Serializable()> Public Class OptionChainExpirationDateRequest
        Inherits BaseAbstract

    End Class

End Namespace
