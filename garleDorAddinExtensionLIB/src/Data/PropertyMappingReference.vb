Namespace Data

    <Serializable()> Public Class PropertyMappingReference
        Inherits Abstracts.BaseAbstract

    End Class

End Namespace
