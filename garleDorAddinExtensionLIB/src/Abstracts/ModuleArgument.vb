Namespace Abstracts

    <Serializable()> Public Class ModuleArgument
        Inherits BaseAbstract

    End Class

End Namespace
