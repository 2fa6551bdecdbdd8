Namespace Abstracts

    <Serializable()> Public Class OptionConfiguration
        Inherits BaseAbstract

    End Class

End Namespace
