' Records when something last changed, optionally for named sub-items, and raises AfterTimeStamp
' each time a stamp is set. Sub-trackers are created on first lookup by key and then reused. A
' separate channel pushes objects through a Reactive Subject and re-raises them as .NET events.
Imports garleDor
Namespace Global.A
Friend Class TimeStampTracker
    Public Event AfterTimeStamp(d As DateTime)
    Public Sub New(ByVal d As DateTime)
        Me._LastChanged = d
    End Sub
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Before the first stamp, GetElaspedTime measures from near DateTime.MinValue and returns a
    ''' very large number.
    ''' </summary>
    Private _LastChanged As DateTime = Date.MinValue.AddHours(1)
    Private _SubItems As Dictionary(Of String, TimeStampTracker)
    Friend ReadOnly Property SubItems As Dictionary(Of String, TimeStampTracker)
        Get
            If Me._SubItems Is Nothing Then Me._SubItems = New Dictionary(Of String, TimeStampTracker)
            Return Me._SubItems
        End Get
    End Property

    Friend ReadOnly Property LastChanged As DateTime
        Get
            Return Me._LastChanged
        End Get
    End Property


    Friend Sub TimeStamp(ByVal d As DateTime)

        Me._LastChanged = d
        RaiseEvent AfterTimeStamp(d)
    End Sub

    Friend Sub TimeStamp()
        Me.TimeStamp(Now)
    End Sub


    Friend Function GetSubStamp(ByVal Key As String) As TimeStampTracker
        ' Never returns Nothing: a missing key gets a fresh tracker, which is stored for later
        ' calls.
        If Not Me.SubItems.ContainsKey(Key) Then Me.SubItems.Add(Key, New TimeStampTracker)
        Return Me.SubItems(Key)
    End Function
    Friend Sub TimeStampAndSubStamp(ByVal Key As String, ByVal stamp As DateTime, ByVal SubStamp As DateTime)
        ' The parent is stamped before the child, and each tracker raises its own AfterTimeStamp.
        Me.TimeStamp(stamp)
        Me.GetSubStamp(Key).TimeStamp(SubStamp)
    End Sub
    Friend Sub TimeStampAndSubStamp(ByVal Key As String)
        ' Now is captured once, so the parent and the child get identical times.
        Dim t As DateTime = Now
        Me.TimeStampAndSubStamp(Key, t, t)
    End Sub

    Friend Function GetElaspedTime() As Single
        Return Me.GetElaspedTime(Me._LastChanged)
    End Function
    Friend Function GetElaspedTime(ByVal d As DateTime) As Single
        ' Returns milliseconds since d, measured against local Now. For example, a stamp 1.5 s ago
        ' gives 1500.
        Return CSng(Now.Subtract(d).TotalMilliseconds)
    End Function
End Class

Friend Class NotificationChannelEventArgs
    Inherits EventArgs
    Public Arg As Object
    Sub New(ByVal e As Object)
        Me.Arg = e
    End Sub
End Class

Friend Class NotificationChannel

    Public Event OnNotification(ByVal sender As Object, ByVal l As NotificationChannelEventArgs)
    Private S As System.Reactive.Subjects.Subject(Of Object) = New System.Reactive.Subjects.Subject(Of Object)
    Private IsSubscribed As Boolean
    Sub SendNotification(ByVal l As Object)
        ' Subscribes on the first send so that the handler is attached only once. Each OnNext then
        ' raises OnNotification synchronously, with Nothing as sender.
        If Not Me.IsSubscribed Then
            Me.S.Subscribe(Sub(item) RaiseEvent OnNotification(Nothing, New NotificationChannelEventArgs(item)))
            Me.IsSubscribed = True
        End If
        Me.S.OnNext(l)
    End Sub

End Class

End Namespace
