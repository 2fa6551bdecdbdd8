Namespace Abstracts

    <Serializable()> Public Class OptionChainRequest
        Inherits BaseAbstract

    End Class

End Namespace
