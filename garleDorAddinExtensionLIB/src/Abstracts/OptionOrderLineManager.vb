Namespace Abstracts

    <Serializable()> Public Class OptionOrderLineManager
        Inherits BaseAbstract

    End Class

End Namespace
