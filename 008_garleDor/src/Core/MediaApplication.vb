' Plays audio feedback for application activity: sound files from a configured folder,
' text-to-speech through one shared speech synthesizer, and Windows system sounds. Assigning the
' messaging application in the constructor hooks its alert events. Each alert looks up a sound
' argument and a voice argument for its activity type, and each plays only if it can play and the
' backtesting check allows it. Speech is handed through the media player's dispatcher to a
' background task, which locks the synthesizer while it cancels earlier speech and starts the new
' text.
Imports System.ComponentModel
Imports System.Data
Imports System.Management
Imports System.Runtime.CompilerServices
Imports System.Speech.Synthesis
Imports System.Threading
Imports System.Windows
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Interfaces
Imports garleDor.Linx

Namespace Core

    <Serializable()>
    Public NotInheritable Class MediaApplication
        Inherits BaseApplication

        ''' <summary>
        ''' Used only for its Dispatcher, which belongs to the thread that constructed this object.
        ''' </summary>
        Private WithEvents MediaElement1 As New Windows.Media.MediaPlayer
        ''' <summary>
        ''' Gates all speech output and is set once in the constructor.
        ''' </summary>
        Dim CanSapiUSeVoice As Boolean
        Dim _SoundDirectory As String
        ''' <summary>
        ''' Keyed by the full file path, so each sound file loads once and its player is reused.
        ''' </summary>
        Dim SoundPlayers As New Dictionary(Of String, System.Media.SoundPlayer)
        Dim _master As MasterApplication

        Public Sub New(ByVal m As MasterApplication)
            MyBase.New(m)

            _master = m
            ' Assigning the WithEvents field attaches both alert handlers below; without it no
            ' alert plays anything.
            _Messaging = m.Applications.Messaging

            Try
                CanSapiUSeVoice = True
            Catch ex As Exception
                CanSapiUSeVoice = False

            End Try
        End Sub


        Public ReadOnly Property VoiceVolume As Integer
            Get
                ' Read from config on every call; PlayTextToSpeech multiplies it by 10, so a
                ' setting of 7 becomes 70 on the synthesizer's 0–100 scale.
                Return Master.Applications.Config.Voice.Volume
            End Get
        End Property
        Public ReadOnly Property SoundVolume As Integer
            Get
                Return Master.Applications.Config.Sound.Volume
            End Get
        End Property

        Public Function GetSoundFileNames() As List(Of String)
            ' Resolved through Master's Media application rather than Me.
            Dim SoundDirectory = Master.Applications.Media.SoundDirectory
            Dim result = System.IO.Directory.GetFiles(SoundDirectory)
            ' Keeps only the text after the last backslash, so "...\Sound\ding.wav" becomes
            ' "ding.wav".
            Return result.Select(New Func(Of String, String)(Function(f) f.Substring(f.LastIndexOf("\") + 1))).ToList
        End Function

        Public ReadOnly Property SoundDirectory As String
            Get
                ' VB treats an empty string as equal to Nothing here, so an empty folder result is
                ' looked up again on the next call.
                If _SoundDirectory = Nothing Then
                    _SoundDirectory = Master.Applications.IO.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.Sound)
                End If
                Return _SoundDirectory
            End Get
        End Property

        Friend Sub PlaySound(ByVal s As SoundMediaArgument)
            If s Is Nothing OrElse s.Media = Nothing Then Exit Sub

            Try
                ' The key is also the file path given to the player, and the folder and media name
                ' are joined without adding a separator.
                Dim key As String = Me.SoundDirectory & s.Media
                If Not Me.SoundPlayers.ContainsKey(key) Then
                    Me.SoundPlayers.Add(key, New System.Media.SoundPlayer)

                    Me.SoundPlayers(key).SoundLocation = key
                    ' Load reads the file synchronously on first use only, and any exception here
                    ' or from Play is logged under "Sound".
                    Me.SoundPlayers(key).Load()

                End If
                ' Stopping first makes a sound that is already playing restart from the beginning.
                Me.SoundPlayers(key).Stop()
                Me.SoundPlayers(key).Play()

            Catch ex As Exception
                Master.Applications.Monitor.LogEvent(New LogEvent("Sound", ex.Message, "Media", "Sound", , "PlaySound"))
            End Try
        End Sub

        Private WithEvents _Messaging As MessagingApplication
        ''' <summary>
        ''' Plain alerts forward with no extended message, so the voice speaks its configured text.
        ''' </summary>
        Private Sub Messaging_OnAlertActivity(ByVal activityType As ActivityEvent.EnumActivityEventType) Handles _Messaging.OnAlertActivity
            Me.Messaging_OnAlertActivityWithExtendedMessage(activityType, Nothing)
        End Sub

        Private Sub Messaging_OnAlertActivityWithExtendedMessage(ByVal activityType As ActivityEvent.EnumActivityEventType, ByVal extendedMessage As ISupportExtendedVoiceMessage) Handles _Messaging.OnAlertActivityWithExtendedMessage
            ' Sound and voice are checked on their own, so one alert can play a file and speak as
            ' well.
            Dim S1 As SoundMediaArgument = Master.Applications.Config.Sound.GetMediaArgument(activityType)
            If (S1 IsNot Nothing AndAlso S1.CanPlay() AndAlso Me.IsAllowedDuringRoute(S1.Enabled_During_Backtest)) Then
                PlaySound(S1)
            End If

            Dim S2 As SoundMediaArgument = Master.Applications.Config.Voice.GetMediaArgument(activityType)
            If (S2 IsNot Nothing AndAlso S2.CanPlay() AndAlso Me.IsAllowedDuringRoute(S2.Enabled_During_Backtest)) Then
                Select Case (activityType)
                    ' Price and fill updates never speak, even when voice is configured for them,
                    ' though their sound file may still play.
                    Case ActivityEvent.EnumActivityEventType.Price_Activity_Update, ActivityEvent.EnumActivityEventType.Fill_Activity_Update
                    Case Else
                        If (S2.UseExtenedVoiceMessage()) Then
                            If (extendedMessage IsNot Nothing) Then
                                ' Replaces the configured text with the message's own text; if the
                                ' flag is set but no message was passed, the configured Media is
                                ' spoken.
                                S2.Media = extendedMessage.GetExtendedVoiceMessage()
                            End If

                        End If
                        Me.PlayTextToSpeech(S2)

                End Select

            End If
        End Sub

        ''' <summary>
        ''' Created on first speech and then reused; the lock keeps concurrent tasks from
        ''' interleaving cancel, settings and speak.
        ''' </summary>
        Private Voice As System.Speech.Synthesis.SpeechSynthesizer

        Public Sub PlayTextToSpeech(ByVal s As SoundMediaArgument)
            If CanSapiUSeVoice Then
                If Me.Voice Is Nothing Then Me.Voice = New System.Speech.Synthesis.SpeechSynthesizer
                Try
                    ' Invoke waits until the lambda runs on the dispatcher thread, and any
                    ' exception from the call is discarded.
                    MediaElement1.Dispatcher.Invoke(Sub()

                                                        ' Text that is Nothing or empty skips speech
                                                        ' entirely.
                                                        If s.Media <> Nothing Then
                                                            System.Threading.Tasks.Task.Factory.StartNew(
                                                        Sub()
                                                            Try
                                                                SyncLock Me.Voice
                                                                    ' Cancelling first means the newest message cuts off
                                                                    ' any speech in progress or queued, instead of
                                                                    ' waiting behind it.
                                                                    Me.Voice.SpeakAsyncCancelAll()
                                                                    Me.Voice.Volume = CInt(Me.VoiceVolume * 10)
                                                                    ' The synthesizer accepts rates from -10 to 10; a
                                                                    ' value outside that range throws, and the exception
                                                                    ' is logged under "Voice".
                                                                    Me.Voice.Rate = CInt(s.Rate)
                                                                    Me.Voice.SpeakAsync(s.Media)
                                                                End SyncLock
                                                            Catch ex As Exception
                                                                Master.Applications.Monitor.LogEvent(New LogEvent("Voice", ex.Message, "Media", "Voice", , "PlayTextToSpeech"))
                                                            End Try
                                                        End Sub)
                                                        End If
                                                    End Sub)
                Catch ex As System.Exception

                End Try

            End If

        End Sub

        Public Sub PlaySystemSound(ByVal e As NotificationOutputItem)

            ' Plays the system sound selected on the notification item.
            PlaySystemSound(e.System_Sound)

        End Sub
        Public Sub PlaySystemSound(e As NotificationInput.EnumSystemSounds)

            Try
                ' Enum values not listed below play nothing, and playback exceptions are ignored.
                Select Case e
                    Case NotificationInput.EnumSystemSounds.Asterisk
                        System.Media.SystemSounds.Asterisk.Play()
                    Case NotificationInput.EnumSystemSounds.Beep
                        System.Media.SystemSounds.Beep.Play()
                    Case NotificationInput.EnumSystemSounds.Exclamation
                        System.Media.SystemSounds.Exclamation.Play()
                    Case NotificationInput.EnumSystemSounds.Hand
                        System.Media.SystemSounds.Hand.Play()
                    Case NotificationInput.EnumSystemSounds.Question
                        System.Media.SystemSounds.Question.Play()
                End Select
            Catch ex As Exception
            End Try

        End Sub

        Public Sub PlayTextToSpeech(ByVal e As Addin.NotificationOutputItem)

            ' Uses the voice settings configured for the CloseApp activity, such as rate and
            ' enable flags, and speaks the notification's message in place of the configured text.
            Dim masterAppMediaSetAndMediaArgument As SoundMediaArgument = Master.Applications.Config.Voice.GetMediaArgument(ActivityEvent.EnumActivityEventType.CloseApp_Activity_Update)
            If masterAppMediaSetAndMediaArgument IsNot Nothing Then
                masterAppMediaSetAndMediaArgument.Media = e.Message
                If masterAppMediaSetAndMediaArgument.CanPlay AndAlso Me.IsAllowedDuringRoute(masterAppMediaSetAndMediaArgument.Enabled_During_Backtest) Then
                    PlayTextToSpeech(masterAppMediaSetAndMediaArgument)
                End If
            End If

        End Sub

        Private Function IsAllowedDuringRoute(ByVal enabledDuringBacktest As Boolean) As Boolean
            ' Speech or sound is allowed when the argument is enabled during backtesting, or when
            ' the data route is not BackTesting; with route BackTesting and the flag False the
            ' result is False, so nothing plays.
            Return enabledDuringBacktest OrElse Master.DataSourceRoute <> AddInDataApplication.EnumDataSourceRoute.BackTesting
        End Function

    End Class
End Namespace
