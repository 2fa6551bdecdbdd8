''' <summary>
''' Defines a notification add-in and its input. The input hides the inherited symbol and bar
''' settings from the form and summarizes its routing in a subtitle. The add-in's GetData either
''' reports input errors or copies the input into a NotificationOutput, so the output is built
''' entirely from the input and no market data is read.
''' </summary>
<Serializable>
Public NotInheritable Class Generic_NotificationInput
    Inherits Addin.NotificationInput
    <Attributes.HideFormMember>
    Public Overrides Property Symbol As String
    <Attributes.HideFormMember>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
    <Attributes.HideFormMember>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
    Public Overrides Function IsValid() As Boolean
        Return MyBase.IsValid()
    End Function
    ''' <summary>
    ''' Produces text such as "  r(Route) i(Frequency) t(3) f(15)", with both enums shown through
    ''' EnumToTitle; the leading space plus the format's own space give two spaces before r.
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle() As String
        Get
            Return " " & String.Format(" r({0}) i({1}) t({2}) f({3})",
                                                   DataHelper.EnumToTitle(Route),
                                                   DataHelper.EnumToTitle(Frequency),
                                        Times_To_Emit_Message,
                                                   Frequency_In_Minutes)
        End Get
    End Property
End Class

<Serializable>
Public NotInheritable Class Generic_Notification
    Inherits Addin.StrategyUtilityBase
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim buffer As New Addin.AddinClassInfo
            With buffer
                .Title = "[i] Generic Notification"
                .Description = "Routes message to various target routes including text to speech, event log, message queue etc."
                .UniqueGUID = "D3C2C203-C850-49C5-A3BA-2E5FDDEE2688"
                .AddinType = Addin.AddinClassInfo.EnumAddinType.Notifier
                .QuickInfoURL = "http://www.vendor.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/Notifications/20_Generic_Notification.htm"
                .Version = 1
                .Released = New Date(2016, 4, 18)
            End With

            Return buffer
        End Get
    End Property

    Public Function GetData(e As Generic_NotificationInput) As Addin.NotificationOutput
        Dim buffer As New Addin.NotificationOutput
        If Not e.IsValid Then
            ' Clearing first leaves only the input's own errors in the result, with the generic
            ' fallback added when the input supplies none.
            buffer.Errors.Clear()
            buffer.Errors.Add(e.Errors)
            If Not buffer.Errors.HasErrors Then
                buffer.Errors.Add("Check input")
            End If
            Return buffer
        End If
        ' Valid input is copied into the output by FromInput, and nothing further is processed
        ' here.
        buffer.FromInput(e)
        Return buffer
    End Function

End Class
