Namespace Addin

    ''' <summary>
    ''' A message for the host to route: spoken, logged, queued or e-mailed, with a system sound.
    ''' </summary>
    <Serializable()> Public Class NotificationOutputItem : Inherits Abstracts.BaseAbstract

        Public Property Title As String
        Public Property Message As String
        Public Property Source As String
        Public Property Route As NotificationInput.EnumRoute
        Public Property System_Sound As NotificationInput.EnumSystemSounds
        Public Property Email_To_Address As String

    End Class

End Namespace
