Namespace Enums

    Public Enum EnumDirection_2_Choices
        Positive
        Negative
    End Enum

End Namespace
