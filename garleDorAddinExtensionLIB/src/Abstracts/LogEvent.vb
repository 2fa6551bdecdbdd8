Namespace Abstracts

    ''' <summary>
    ''' An entry of the program's event log. Events with the same UniqueKey are one entry that
    ''' counts its repeats (LogCount); without a key given, title and message make the key.
    ''' </summary>
    <Serializable()> Public Class LogEvent
        Inherits BaseMonitoring

        ''' <summary>
        ''' Information is the default (0) for events made with the constructors that do not set
        ''' LogType.
        ''' </summary>
        Public Enum EnumLogType
            Information
            Main
        End Enum

        Public Property LogType As EnumLogType
        Public Property Message As String
        Public Property Category As String
        Public Property Source As String
        Public Property RecordStyle As EnumRecordStyle
        ''' <summary>
        ''' Nothing in this class changes LogCount; it starts at 0.
        ''' </summary>
        Public Property LogCount As Integer

        ''' <summary>
        ''' This constructor leaves UniqueKey as Nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(LogType As EnumLogType, Title As String)
            Me.LogType = LogType
            Me.Title = Title
            ' The title alone is the key, so events with the same title are one entry whatever
            ' their message.
            UniqueKey = Title
        End Sub

        Public Sub New(Title As String, Message As String, Optional Category As String = Nothing, Optional Source As String = Nothing,
                       Optional RecordStyle As EnumRecordStyle = EnumRecordStyle.Comprehensive, Optional UniqueKey As String = Nothing)
            Me.Title = Title
            Me.Message = Message
            Me.Category = Category
            Me.Source = Source
            Me.RecordStyle = RecordStyle
            ' Only Nothing is replaced, so an empty key passed in is kept. For example, Title
            ' "Feed" with Message "Timeout" gives the key "Feed|Timeout", and a message that
            ' differs each time makes a new entry each time.
            Me.UniqueKey = If(UniqueKey, Title & "|" & Message)
        End Sub

        Public Overrides Function GetSystemStateReportItem() As SystemStateReportItem
            ' Title heads the report line with the message as its value, and the other fields
            ' become its child lines.
            Dim r = New SystemStateReportItem(Title, Message)
            r.Add(New SystemStateReportItem("Category", Category))
            r.Add(New SystemStateReportItem("Source", Source))
            r.Add(New SystemStateReportItem("Count", LogCount))
            r.Add(New SystemStateReportItem("Created", Created))
            Return r
        End Function

    End Class

End Namespace
