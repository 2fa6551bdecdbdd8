Namespace Enums

    Public Enum EnumMaxMinType
        Max
    End Enum

End Namespace
