Namespace Abstracts

    ''' <summary>
    ''' An alert: conditions that, once met, notify the user (in the program, by sound, e-mail or
    ''' text) and then delete, deactivate or re-activate the alert. The "Quietly" calls change its
    ''' state without notifying bound views; SyncStatus publishes those changes later.
    ''' </summary>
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
            None
            Alert01
        End Enum

        Public Property Title As String
        Public Property Target As EnumAlertTarget = EnumAlertTarget.InApp
        Public Property Email As String
        Public Property Sound As EnumSounds = EnumSounds.Alert01
        Public Property CompletionAction As EnumAlertCompletionAction = EnumAlertCompletionAction.DeActivate
        Public Property IsOneTimeAlert As Boolean
        Public Property IsOnline As Boolean = True
        Public Property IsProcessing As Boolean
        Public Property LastUpdated As DateTime
        ''' <summary>The root of the alert's condition tree (as the condition form edits it).</summary>
        Public Property MarketConditions As New MarketCondition
        ''' <summary>A message given by the program (an order fill) instead of the one made from the conditions.</summary>
        Public Property EmailMessage As String

        ''' <summary>Whether the alert is checked: online and not already being processed.</summary>
        Public Function CanSendAlert() As Boolean
            Return IsOnline AndAlso Not IsProcessing
        End Function

        Private _RequiresStatusUpdate As Boolean
        Public ReadOnly Property RequiresStatusUpdate As Boolean
            Get
                Return _RequiresStatusUpdate
            End Get
        End Property

        Public Sub TimeStampLastUpdated()
            LastUpdated = Now
        End Sub

        Public Function GetFilename() As String
            Return ItemGUID & ".xml"
        End Function

        ''' <summary>The e-mail text: the alert's title and the conditions that were met.</summary>
        Public Function GetEmailMessage() As String
            If Not String.IsNullOrEmpty(EmailMessage) Then Return EmailMessage
            Dim sb As New Text.StringBuilder
            sb.AppendLine("Alert: " & Title)
            sb.AppendLine("Time: " & Now.ToString("G", Globalization.CultureInfo.InvariantCulture))
            For Each c In MarketConditions.Items
                sb.AppendLine(" - " & c.Title)
            Next
            Return sb.ToString
        End Function

        Public Sub SetAsProcessingQuietly()
            SetProcessingQuietly(True)
        End Sub

        Public Sub TakeOfflineQuietly()
            SetQuietly(False)
        End Sub

        Public Sub BringOnlineQuitely()
            SetQuietly(True)
        End Sub

        Private Sub SetProcessingQuietly(value As Boolean)
            SupressNotifyChange()
            IsProcessing = value
            ResumeNotifyChange()
            _RequiresStatusUpdate = True
        End Sub

        Private Sub SetQuietly(Online As Boolean)
            SupressNotifyChange()
            IsOnline = Online
            IsProcessing = False
            ResumeNotifyChange()
            _RequiresStatusUpdate = True
        End Sub

        ''' <summary>Publishes the changes made quietly to bound views.</summary>
        Public Sub SyncStatus()
            If Not _RequiresStatusUpdate Then Exit Sub
            _RequiresStatusUpdate = False
            NotifyChange("IsOnline")
            NotifyChange("IsProcessing")
        End Sub

        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            SaveToByKey(x, "MarketConditions", MarketConditions.Save)
            Return x
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            MarketConditions = New MarketCondition
            Dim m = GetLoadByKey(e, "MarketConditions")
            If m IsNot Nothing Then MarketConditions.Load(m)
        End Sub

    End Class

End Namespace
