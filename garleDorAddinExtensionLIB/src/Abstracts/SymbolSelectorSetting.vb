Namespace Abstracts

    <Serializable()> Public Class SymbolSelectorSetting
        Inherits BaseAbstract

    End Class

End Namespace
