' TimerInput holds the settings for a timer and tells the data form which fields to show for the
' chosen timer type. TimerSolution.GetData uses those settings to decide whether the timer
' condition holds on this call. State survives between calls in session dictionaries. The input's
' own session keeps "LastTime", "WindowOpen", "WindowOpenTime" and "NTI_LastValue". The associated
' order's session keeps "GlobalLastTime" plus Thread_ID, which a Reset_Timer input writes so that
' timers sharing the ID restart. GetData checks IsValid, then CanProcess, then branches on
' Aperture_Type, applies Auto_Reset and finally stores LastTime.
Imports garleDor.Data.HistQuoteDataBaseRequest
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts.MarketMath

<Serializable()>
Public NotInheritable Class TimerInput
    Inherits Addin.StrategyUtilityInput
    Implements Interfaces.IGenerateDataFormDisplayRules
    Private _Auto_Reset As Boolean

    ''' <summary>
    ''' Ping is 0 and the following members count up from it (Window 1, Stop_Watch 2, Sleep 3,
    ''' Trading_Interval 4, NEXT_Trading_Interval 5), while Reset_Timer is fixed at 99.
    ''' </summary>
    Enum EnumApertureType
        Ping = 0
        Window
        Stop_Watch
        Sleep
        Trading_Interval
        NEXT_Trading_Interval
        Reset_Timer = 99
    End Enum

    <Display(Description:="Resets timer after its conditions are true.")>
    Public Property Auto_Reset As Boolean
        Get
            Return _Auto_Reset
        End Get
        Set(ByVal value As Boolean)
            _Auto_Reset = value
        End Set
    End Property
    ''' <summary>
    ''' GetDataFormDisplayRules matches this property's name to decide which of the other timer
    ''' fields the form shows.
    ''' </summary>
    <Attributes.FormDisplayTrigger()>
    <Display(Name:="Timer Type", Description:="Specifies the type of timer solution.")>
    Public Property Aperture_Type As EnumApertureType

    ''' <summary>
    ''' Serves as the open-window length for Window, the elapsed minutes for Stop_Watch, the sleep
    ''' length for Sleep and the window length after the offset for Trading_Interval.
    ''' </summary>
    Public Property Window_Size_in_Minutes As Decimal = 1

    ''' <summary>
    ''' Added to the interval snap point only by the Trading_Interval and NEXT_Trading_Interval
    ''' types, and the form shows it only for those two.
    ''' </summary>
    Public Property Window_Offest_in_Minutes As Decimal

    ''' <summary>
    ''' Sets the Ping gap, the closed gap between windows, and the snap interval for both
    ''' trading-interval types; CanProcess requires it to be above zero except for Stop_Watch.
    ''' </summary>
    Public Property Interval_In_Minutes As Decimal = 5

    ''' <summary>
    ''' Appended to the "GlobalLastTime" key on the associated order's session, so a Reset_Timer
    ''' restarts only the timers that share its ID.
    ''' </summary>
    <Display(Description:="An ID used to link timers.")>
    Public Property Thread_ID As Integer = 0

    ''' <summary>
    ''' Only a change of Aperture_Type yields rules; any other property name returns an empty rule.
    ''' For example, Ping hides Window_Size_in_Minutes and shows Interval_In_Minutes and Auto_Reset.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim result As New Rules.DataFormDisplayRule

        Dim ToogleList As New List(Of String)
        Dim ToogleList2 As New List(Of String)
        Select Case PropertyName
            Case NameOf(Me.Aperture_Type)
                ToogleList2.AddRange(New String() {NameOf(Window_Size_in_Minutes)})
                ToogleList.AddRange(New String() {NameOf(Interval_In_Minutes)})
                ToogleList.AddRange(New String() {NameOf(Auto_Reset)})

                Select Case Me.Aperture_Type

                    Case EnumApertureType.Window
                        result.ShowProperties.AddRange(ToogleList2)
                        result.ShowProperties.AddRange(ToogleList)

                    Case EnumApertureType.Ping
                        result.HideProperties.AddRange(ToogleList2)
                        result.ShowProperties.AddRange(ToogleList)

                    ' Auto_Reset is hidden together with the interval, then added to the shown
                    ' list and removed from the hidden one, so it stays visible while only the
                    ' interval is hidden.
                    Case EnumApertureType.Sleep, EnumApertureType.Stop_Watch
                        result.ShowProperties.AddRange(ToogleList2)
                        result.HideProperties.AddRange(ToogleList)
                        result.ShowProperties.AddRange(New String() {NameOf(Auto_Reset)})
                        result.HideProperties.Remove("Auto_Reset")

                    Case EnumApertureType.Trading_Interval
                        result.ShowProperties.AddRange(ToogleList)
                        result.ShowProperties.AddRange(ToogleList2)

                    ' Window size is first shown with the others, then removed and hidden, leaving
                    ' only the interval and Auto_Reset visible.
                    Case EnumApertureType.NEXT_Trading_Interval
                        result.ShowProperties.AddRange(ToogleList)
                        result.ShowProperties.AddRange(ToogleList2)
                        result.ShowProperties.Remove(NameOf(Window_Size_in_Minutes))
                        result.HideProperties.AddRange(New String() {NameOf(Window_Size_in_Minutes)})

                    Case EnumApertureType.Reset_Timer
                        result.HideProperties.AddRange(ToogleList)
                        result.HideProperties.AddRange(ToogleList2)
                        result.HideProperties.Add(NameOf(Auto_Reset))

                End Select
                ' The offset field is passed as true only for the two trading-interval types and
                ' as false for every other type.
                Dim ShowOffest = (Aperture_Type = EnumApertureType.Trading_Interval OrElse Aperture_Type = EnumApertureType.NEXT_Trading_Interval)
                result.AddToogleType(New List(Of String)(New String() {NameOf(Window_Offest_in_Minutes)}), ShowOffest)


        End Select
        Return result
    End Function

#Region "Forget properties"
    <Attributes.HideFormMember()>
    Public Overrides Property Symbol As String

    <Attributes.HideFormMember()> Public Overrides Property Interval As EnumBarInterval

    <Attributes.HideFormMember()> Public Overrides Property Time_Span As EnumBarTimeSpan
#End Region


    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetAutoInputTitle()
        End Get
    End Property

    ''' <summary>
    ''' Returns True unconditionally.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    Public Overrides Function GetIconName(ByVal classInfo As Addin.AddinClassInfo) As String
        Select Case Aperture_Type
            Case EnumApertureType.Stop_Watch
                Return "Addin_Timer_Bomb.png"
            Case Else
                Return "Timer.png"
        End Select

    End Function

    Public Overrides Function IsValid() As Boolean
        Return MyBase.IsValid
    End Function

    ''' <summary>
    ''' Stop_Watch passes without checks, every other type needs a positive interval, and Window
    ''' also needs a positive window size; GetData adds an error when this returns False.
    ''' </summary>
    Public Function CanProcess() As Boolean

        If Aperture_Type = EnumApertureType.Stop_Watch Then Return True

        Dim out As Boolean = Interval_In_Minutes > 0
        Select Case Aperture_Type
            Case EnumApertureType.Window
                out = out AndAlso Window_Size_in_Minutes > 0
        End Select
        Return out

    End Function
End Class


<Serializable()>
Public NotInheritable Class TimerSolution
    Inherits Addin.StrategyUtilityBase


    Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With {.Title = "[i] Timer", .Description = "Timer based solutions",
                .UniqueGUID = "1E9FE9DF-A68D-4D19-A7E0-62E18B3291D2", .AddinType = Addin.AddinClassInfo.EnumAddinType.System,
                .Version = 1,
                .Released = #07/16/2016#}

        End Get
    End Property


    Public Function GetData(ByVal e As TimerInput) As Addin.StrategyUtilityOutput

        Dim result As New Addin.StrategyUtilityOutput

        Dim CurrentNotification As New Addin.StrategyUtilityItemStatus(True)

        ' Copies the input's own errors and adds a generic message only when none were recorded.
        If Not e.IsValid() Then
            result.Errors.Clear()
            result.Errors.Add(e.Errors)
            If Not result.Errors.HasErrors Then result.Errors.Add("Check input")
            Return result
        End If

        If e.CanProcess() Then


            Dim MyNow As Date = Now()

            ' A missing GlobalLastTime falls back to one year ago, so it cannot exceed LastTime. A
            ' missing LastTime falls back to now, so the first Ping or Window call measures from
            ' this moment.
            Dim GlobalLastTime As Date = New Date(CLng(e.AssociatedOrderInfo.AssociatedOrder.Session.Item(CStr("GlobalLastTime" & e.Thread_ID), MyNow.AddYears(-1).Ticks))),
                LastTime As Date = New Date(CLng(e.Session.Item(CStr("LastTime"), MyNow.Ticks)))

            ' A LastTime in the future comes from Auto_Reset or Reset_Timer pushing it two years
            ' ahead. A reset newer than LastTime means another timer with the same Thread_ID was
            ' reset. Either case restarts timing from now.
            If LastTime > MyNow Or GlobalLastTime > LastTime Then LastTime = MyNow

            Select Case e.Aperture_Type

                Case TimerInput.EnumApertureType.Ping
                    ' With a 5-minute interval and LastTime 10:00, a call at 10:06 fires and moves
                    ' LastTime to 10:06, while one at 10:04 does not.
                    CurrentNotification.Value = MyNow.Subtract(LastTime).TotalMinutes > e.Interval_In_Minutes
                    If CurrentNotification.Value Then LastTime = MyNow

                ' Alternates between closed for Interval minutes and open for Window_Size minutes.
                ' With values 5 and 1, the window opens after more than 5 minutes, stays open for
                ' under 1 minute from WindowOpenTime, then closes and restarts LastTime.
                Case TimerInput.EnumApertureType.Window

                    Dim WindowOpen As Boolean = CBool(e.Session.Item(CStr("WindowOpen"), False))
                    If WindowOpen Then
                        Dim WindowOpenTime As Date = New Date(CLng(e.Session.Item(CStr("WindowOpenTime"), MyNow.Ticks)))
                        WindowOpen = MyNow.Subtract(WindowOpenTime).TotalMinutes < e.Window_Size_in_Minutes
                        If Not WindowOpen Then LastTime = MyNow
                    Else
                        WindowOpen = MyNow.Subtract(LastTime).TotalMinutes > e.Interval_In_Minutes

                        If WindowOpen Then
                            WindowOpen = True
                            LastTime = MyNow
                            e.Session.Item(CStr("WindowOpenTime"), Nothing) = LastTime.Ticks
                        End If
                    End If
                    e.Session.Item(CStr("WindowOpen"), Nothing) = WindowOpen
                    CurrentNotification.Value = WindowOpen

                Case TimerInput.EnumApertureType.Stop_Watch
                    ' Fires once at least |Window_Size| minutes have passed since LastTime.
                    ' LastTime is not advanced here, so it keeps firing until a reset or
                    ' Auto_Reset.
                    CurrentNotification.Value = LastTime <= MyNow.AddMinutes((Math.Abs(e.Window_Size_in_Minutes) * -1))
                Case TimerInput.EnumApertureType.Sleep
                    ' Blocks the calling thread, for example 0.5 minutes becomes 30000 ms; a
                    ' negative size adds an error instead of sleeping.
                    If e.Window_Size_in_Minutes < 0 Then
                        result.Errors.Add("Check input")
                    Else
                        Threading.Thread.Sleep(CInt(e.Window_Size_in_Minutes * 60 * 1000))
                        CurrentNotification.Value = True
                    End If

                Case TimerInput.EnumApertureType.Trading_Interval

                    ' Fires from snap point plus offset through that point plus the window size,
                    ' inclusive; with snap 10:00, offset 2 and size 1, it fires from 10:02 to
                    ' 10:03.
                    Dim LastDate As Date = GetIntervalSnapPointByMinute(Now, e.Interval_In_Minutes)
                    Dim LastDate1 = LastDate.AddMinutes(e.Window_Offest_in_Minutes), LastDate2 = LastDate1.AddMinutes(e.Window_Size_in_Minutes)
                    CurrentNotification.Value = (Now.Ticks >= LastDate1.Ticks AndAlso Now.Ticks <= LastDate2.Ticks)

                Case TimerInput.EnumApertureType.NEXT_Trading_Interval

                    ' Date.MinValue ticks mean no target has been stored yet.
                    Dim LastDate As New Date(CLng(e.Session.Item("NTI_LastValue", Date.MinValue.Ticks)))

                    If LastDate.Ticks = Date.MinValue.Ticks Then
                        ' The first target is snap point plus offset plus one interval, with the
                        ' interval rounded to whole minutes by CInt.
                        LastDate = GetIntervalSnapPointByMinute(Now, e.Interval_In_Minutes).AddMinutes(e.Window_Offest_in_Minutes)
                        LastDate = LastDate.AddMinutes(New TimeSpan(0, CInt(e.Interval_In_Minutes), 0).TotalMinutes)
                    End If
                    CurrentNotification.Value = Now.Ticks >= LastDate.Ticks

                    ' After firing, the next target is computed from the fired target rather than
                    ' from now, so each call fires at most once per target.
                    If CurrentNotification.Value Then

                        LastDate = GetIntervalSnapPointByMinute(LastDate, e.Interval_In_Minutes).AddMinutes(e.Window_Offest_in_Minutes)
                        LastDate = LastDate.AddMinutes(New TimeSpan(0, CInt(e.Interval_In_Minutes), 0).TotalMinutes)
                    End If


                    e.Session.Item("NTI_LastValue", Nothing) = LastDate.Ticks

                Case TimerInput.EnumApertureType.Reset_Timer

                    ' Other timers with this Thread_ID then see GlobalLastTime above their
                    ' LastTime and restart. This timer's own LastTime is pushed two years ahead,
                    ' and its NEXT_Trading_Interval target is cleared.
                    e.AssociatedOrderInfo.AssociatedOrder.Session.Item(CStr("GlobalLastTime" & e.Thread_ID), Nothing) = MyNow.Ticks
                    LastTime = Now.AddYears(2)
                    CurrentNotification.Value = True

                    e.Session.Item("NTI_LastValue", Nothing) = Date.MinValue.Ticks
            End Select

            ' A future LastTime makes the next call restart from now through the check after
            ' loading the session.
            If e.Auto_Reset AndAlso Not result.Errors.Any() AndAlso CurrentNotification.Value Then
                LastTime = Now.AddYears(2)
            End If

            ' Written for every type, including those that do not read LastTime.
            e.Session.Item(CStr("LastTime"), Nothing) = LastTime.Ticks

            result.Add(CurrentNotification)
        Else
            result.Errors.Add("No Root Order found")
        End If

        Return result

    End Function


End Class
