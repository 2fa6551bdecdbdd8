' Holds the settings for a sound alert: its mode, media, rate and voice, plus a flag for
' backtests.
Namespace Abstracts
<Serializable()>
Public NotInheritable Class SoundMediaArgument : Inherits BaseAbstract

    Public Property Mode As EnumSoundMode = EnumSoundMode.Enabled
    Public Property Enabled_During_Backtest As Boolean
    Public Property Media As String
    Public Property Rate As Integer
    Public Property Voice As String

    Public Enum EnumSoundMode
        Enabled
        Disabled
    End Enum

    ''' <summary>
    ''' Playback depends only on Mode; Enabled_During_Backtest is not consulted here.
    ''' </summary>
    Public Function CanPlay() As Boolean
        Return Mode = EnumSoundMode.Enabled
    End Function

    Public Function UseExtenedVoiceMessage() As Boolean
        ' Returns True whatever the settings are.
        Return True
    End Function

End Class
End Namespace
