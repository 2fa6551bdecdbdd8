Namespace Abstracts

    <Serializable()> Public Class OptionBuilderNodeRender
        Inherits BaseAbstract

    End Class

End Namespace
