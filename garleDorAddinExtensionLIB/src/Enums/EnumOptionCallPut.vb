Namespace Enums

    Public Enum EnumOptionCallPut
        Call_Option
        Put_Option
    End Enum

End Namespace
