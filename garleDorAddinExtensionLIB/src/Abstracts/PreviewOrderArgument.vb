Namespace Abstracts

    <Serializable()> Public Class PreviewOrderArgument
        Inherits BaseAbstract

    End Class

End Namespace
