Namespace Abstracts

    <Serializable()> Public Class Level1Quote
        Inherits BaseAbstract

        Public Enum EnumLevel_1_DataPointType
            None
        End Enum

    End Class

End Namespace
