Namespace Abstracts

    <Serializable()> Public Class SerializationAdapter(Of T)
        Inherits BaseAbstract

    End Class

End Namespace
