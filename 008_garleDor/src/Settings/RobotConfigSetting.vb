' Holds the robot trading switches and turns notices that a window opened or closed into changes
' of the enabled flag. RobotTradingIsEnabled is the shared state: the Friend methods set or flip
' it and then call UpdateRobotTradingState. That method raises OnRobotEnabledStateChanged with the
' current value. Auto-stop first raises OnAutoStopBecauseWindowClosed, so a handler can veto the
' stop through the ByRef Cancel. ApplyStartUpRules forces trading off at startup when manual start
' is required.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Core.LicApplication

Namespace Settings
    <Serializable(), Bindable(True)> Public NotInheritable Class RobotConfigSetting
        Inherits ConfigSetting
        Implements IEditableObject


#Region "       MEMBERS"

        Public Event OnEndEdit()

        <Display(Name:="Robot Trading Must be Manually Started.", Description:="Specifies that Robot trading will not start until manually activated.")>
        Public Property RobotTradingMustBeManuallyEnabled As Boolean = True
        ''' <summary>
        ''' Assigning this property directly raises no event. The methods below notify listeners
        ''' after each change they make.
        ''' </summary>
        Public Property RobotTradingIsEnabled As Boolean
        Public Event OnRobotEnabledStateChanged(ByVal e As Boolean)

        <Display(Name:="Enable when Robot Window Opens.", Description:="Robotic trading will start automatically when any Robot window appears in a layout.")>
        Public Property AutoStartRobotSystemWhenRobotOpens As Boolean = False
        <Display(Name:="Disable when Robot Window Closes.", Description:="Robotic trading will stop when any Robot window closes and there are no more Robot windows open in a layout .")>
        Public Property AutoStopRobotSystemWhenRobotCloses As Boolean = False
        Public Event OnAutoStopBecauseWindowClosed(ByRef Cancel As Boolean, ByVal SenderID As String)

        ''' <summary>
        ''' Requires a license of at least the Robot type, set through members inherited from
        ''' ConfigSetting.
        ''' </summary>
        Sub New()
            MinimumLicense = EnumLicenseTypes.Robot
            RequiresLicense = True
        End Sub

#End Region

#Region "        Trading Logic Starts"

        ''' <summary>
        ''' Acts only when auto-start is on and trading is off, so opening a further window raises
        ''' no repeated state event.
        ''' </summary>
        Friend Sub AutoStartBecauseWindowOpened()
            If AutoStartRobotSystemWhenRobotOpens _
                AndAlso Not RobotTradingIsEnabled Then
                RobotTradingIsEnabled = True
                UpdateRobotTradingState()
            End If
        End Sub

        ''' <summary>
        ''' Does nothing unless auto-stop is on and trading is running. Cancel starts False, so
        ''' trading stops unless a handler sets it True. The state event is raised in both cases,
        ''' and it reports True when the stop was vetoed.
        ''' </summary>
        Friend Sub AutoStopBecauseWindowClosed(ByVal SenderID As String)
            Dim Cancel As Boolean
            If AutoStopRobotSystemWhenRobotCloses _
                AndAlso RobotTradingIsEnabled Then
                RaiseEvent OnAutoStopBecauseWindowClosed(Cancel, SenderID)
                If Cancel = False Then
                    RobotTradingIsEnabled = False
                End If
                UpdateRobotTradingState()
            End If
            SenderID = Nothing
        End Sub

        Friend Sub UpdateRobotTradingState()
            RaiseEvent OnRobotEnabledStateChanged(_RobotTradingIsEnabled)
        End Sub
        Friend Sub ToggleRobotTrading()
            RobotTradingIsEnabled = Not RobotTradingIsEnabled
            UpdateRobotTradingState()
        End Sub

#End Region

#Region "        Interface"
        ''' <summary>
        ''' Raises the state event even when the flag is unchanged, so listeners pick up the loaded
        ''' value at startup.
        ''' </summary>
        Public Overrides Sub ApplyStartUpRules()

            If RobotTradingMustBeManuallyEnabled Then
                RobotTradingIsEnabled = False
            End If

            UpdateRobotTradingState()

        End Sub

        Public Sub BeginEdit() Implements IEditableObject.BeginEdit

        End Sub
        Public Sub CancelEdit() Implements IEditableObject.CancelEdit

        End Sub
        Public Sub EndEdit() Implements IEditableObject.EndEdit
            RaiseEvent OnEndEdit()
        End Sub
#End Region


    End Class

End Namespace
