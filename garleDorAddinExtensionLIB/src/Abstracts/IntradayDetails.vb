Namespace Abstracts

    <Serializable()> Public Class IntradayDetails
        Inherits BaseAbstract

    End Class

End Namespace
