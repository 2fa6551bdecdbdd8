Namespace Abstracts

    <Serializable()> Public Class AlertItem
        Inherits BaseAbstract

        Public Enum EnumAlertTarget
            None
            InApp
            Sound
            Email
            Text_Message
        End Enum

        Public Enum EnumAlertCompletionAction
            Delete_Alert
            DeActivate
            Re_Activate
        End Enum

        Public Enum EnumSounds
            Alert01
        End Enum

    End Class

End Namespace
