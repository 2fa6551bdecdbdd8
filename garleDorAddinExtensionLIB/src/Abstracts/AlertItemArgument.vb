Namespace Abstracts

    <Serializable()> Public Class AlertItemArgument
        Inherits BaseAbstract

    End Class

End Namespace
