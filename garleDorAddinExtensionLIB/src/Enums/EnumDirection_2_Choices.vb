Namespace Enums

    ''' <summary>A direction of two choices: up (positive) or down (negative).</summary>
    Public Enum EnumDirection_2_Choices
        Positive
        Negative
    End Enum

End Namespace
