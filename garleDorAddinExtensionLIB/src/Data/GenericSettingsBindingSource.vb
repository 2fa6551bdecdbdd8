Namespace Data

    <Serializable()> Public Class GenericSettingsBindingSource
        Inherits Abstracts.BaseAbstract

    End Class

End Namespace
