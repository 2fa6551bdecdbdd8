Namespace Addin

    ''' <summary>
    ''' The input of a notification: where the message goes (Route), how often it may repeat, and the
    ''' system sound that goes with it. The host routes the NotificationOutput's items.
    ''' </summary>
    <Serializable()> Public Class NotificationInput : Inherits InputBase

        Public Enum EnumRoute
            Text_To_Speech = 0
            Event_Log
            Message_Queue
            Email
        End Enum

        Public Enum EnumFrequency
            Once = 0
            Every_Time
            Times_Per_Period
        End Enum

        Public Enum EnumSystemSounds
            None = 0
            Asterisk
            Beep
            Exclamation
            Hand
            Question
        End Enum

        Public Property Route As EnumRoute
        Public Property Frequency As EnumFrequency
        Public Property Times_To_Emit_Message As Integer = 1
        Public Property Frequency_In_Minutes As Integer = 5
        Public Property Sound As EnumSystemSounds
        Public Property Message As String
        Public Property Email_To_Address As String

    End Class

End Namespace
