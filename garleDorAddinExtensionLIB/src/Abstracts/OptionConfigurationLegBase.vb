Namespace Abstracts

    <Serializable()> Public Class OptionConfigurationLegBase
        Inherits BaseAbstract

    End Class

End Namespace
