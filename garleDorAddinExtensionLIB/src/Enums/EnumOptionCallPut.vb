Namespace Enums

    ''' <summary>The side of an option: call or put.</summary>
    Public Enum EnumOptionCallPut
        Call_Option
        Put_Option
    End Enum

End Namespace
