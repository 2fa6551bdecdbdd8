' Defines three settings holders for trading robots, at global, group and per-robot scope. Each is
' a NotInheritable, serializable, bindable class whose properties carry DataAnnotations Display
' and Range metadata for grouping, labels, ordering and bounds. Most values are plain
' auto-properties with defaults. A few per-robot setters normalise their input: the minimum trade
' interval is capped at one day, and time spans are stored as absolute values. The global and
' group classes each keep a private trading counter, which their Clean override sets back to zero
' through a Friend clear method.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes

Namespace Abstracts

    ''' <summary>
    ''' Serializable allows runtime serialization of the whole settings object, and Bindable(True)
    ''' marks it as suitable for data binding. NotInheritable keeps the property set fixed at this
    ''' class plus what RobotConfigurationBase supplies.
    ''' </summary>
    <Serializable()>
    <Bindable(True)>
    Public NotInheritable Class RobotGlobalConfiguration
        Inherits RobotConfigurationBase

        ''' <summary>
        ''' Members are numbered from 1 and no member has the value zero, so a zero read back from
        ''' storage or a cast would match no named ordering. The property below sidesteps the enum's
        ''' zero default by starting at Priority_First_Then_Performance.
        ''' </summary>
        Public Enum EnumOrderBy
            Priority = 1
            Performance = 2
            Gain = 3
            Priority_First_Then_Performance = 4
            Priority_First_Then_Gain = 5
        End Enum

        ''' <summary>
        ''' Every property in this class shares the EOD display group and sets AutoGenerateField, so
        ''' a DataAnnotations-driven editor can build one section for all of them.
        ''' </summary>
        <Display(GroupName:="EOD", Name:="Reset All Metrics When Starting", Description:="Specifies whether all robot metrics will be reset when starting a robot session.", AutoGenerateField:=True)>
        Public Property ResetAllRobotMetricsWhenStarting As Boolean = True

        '#######################################################################################################################################################################
        <Display(GroupName:="EOD", Name:="Ignore System Wide Global Conditions", Description:="Specifies that all robots will ignore any system wide global condition previously set in the conditions manager.", AutoGenerateField:=True)>
        Public Property IgnoreSystemWideGlobalConditionForAllRobots As Boolean = True

        '#######################################################################################################################################################################
        <Display(GroupName:="EOD", Name:="Show warning for manually placed trades", AutoGenerateField:=True)>
        Public Property ShowWarningForManauallyPlacedTrades As Boolean = True

        '#######################################################################################################################################################################
        <Display(GroupName:="EOD", Name:="Show message before docking robots.", AutoGenerateField:=True)>
        Public Property ShowWarningWhenDockingRobots As Boolean = True

        '#######################################################################################################################################################################
        <Display(GroupName:="EOD", Name:="Show warning when resetting performance metrics", Description:="Resetting the performance metrics include setting wins,losses, profit, etc to zero.", AutoGenerateField:=True)>
        Public Property ShowWarningWhenResetingMetrics As Boolean = True

        '#######################################################################################################################################################################
        <Display(GroupName:="EOD", Name:="Take all Robots offline when starting", AutoGenerateField:=True)>
        Public Property TakeAllRobotsOfflineWhenStarting As Boolean = True

        '#######################################################################################################################################################################
        <Display(GroupName:="EOD", Name:="Take all Robots offline when stopping", AutoGenerateField:=True)>
        Public Property TakeAllRobotsOfflineWhenStopping As Boolean = True

        '#######################################################################################################################################################################
        <Display(GroupName:="EOD", Name:="Take orphaned Robots offline.", Description:="Specifies that a robot in trading mode without an associated order in the queue will be taken offline, otherwise it will be placed back online.", AutoGenerateField:=True)>
        Public Property PlaceOrphanedRobotsOffline As Boolean = True

        '#######################################################################################################################################################################
        <Display(GroupName:="EOD", Name:="Winning trades are greater than", Description:="Specifies your definition of a winning trade. Example : 0.00 + commission cost. This setting will determine if a robot was successful or not.", AutoGenerateField:=True)>
        Public Property WinningTradeIsGreaterThan As Decimal = 0.0D

        '#############################################################################################################################################################################

        <Display(GroupName:="EOD", Name:="Maximum Robots online at once", Description:="Specifies the maximum robots allowed to be online at the same time. Zero means no limit.", AutoGenerateField:=True)>
        <Range(0, 100, ErrorMessage:="Range 0 - 100")>
        Public Property MaxRobotsAllowedRunningAtOnce As Integer = 0


        '#############################################################################################################################################################################


        <Display(GroupName:="EOD", Name:="Robot candidates are selected in order by", AutoGenerateField:=True)>
        Public Property OrderRobotSelectionBy As EnumOrderBy = EnumOrderBy.Priority_First_Then_Performance

        '###############################################################################################################################################################################

        <Range(0, 100, ErrorMessage:="Range 0 - 100")>
        <Display(GroupName:="EOD", Name:="Maximum Robots trading at once", Description:="Specifies the maximum robots allowed to be trading at the same time. Zero means no limit.", AutoGenerateField:=True)>
        Public Property MaxRobotsAllowedTradingAtOnce As Integer = 0

        ''' <summary>
        ''' Private counter that starts at zero; in this class it is only ever assigned zero,
        ''' through ClearMaxRobotsAllowedTradingAtOnceFlag.
        ''' </summary>
        Private MaxRobotsAllowedTradingNow As Integer = 0
        ''' <summary>
        ''' Friend scope lets other code in the assembly reset the counter without exposing it
        ''' publicly; Clean reaches the same reset through this method.
        ''' </summary>
        Friend Sub ClearMaxRobotsAllowedTradingAtOnceFlag()
            MaxRobotsAllowedTradingNow = 0
        End Sub

        ''' <summary>
        ''' Overrides the base class's Clean; for the global configuration the only work is zeroing
        ''' the trading counter, and every other setting keeps its value.
        ''' </summary>
        Friend Overrides Sub Clean()
            ClearMaxRobotsAllowedTradingAtOnceFlag()
        End Sub

    End Class

    ''' <summary>
    ''' Group-level settings holder. It derives from RobotConfigurationSuperBase rather than
    ''' RobotConfigurationBase and adds symbol override, post-trade behaviour, a trading cap and a
    ''' processing style.
    ''' </summary>
    <Serializable()>
    <Bindable(True)>
    Public NotInheritable Class RobotGroupConfiguration
        Inherits RobotConfigurationSuperBase

        ''' <summary>
        ''' Continue_Running has the value zero, the enum's default, so an unset or zeroed value of
        ''' this type means Continue_Running.
        ''' </summary>
        Public Enum EnumAfterTradeAction
            Continue_Running = 0
            Take_Other_Robots_Offline = 1
            Bring_Other_Robots_Online = 2
        End Enum

        ''' <summary>
        ''' Process_One_by_One is zero, so Group_Processing_Style, which has no initializer, starts
        ''' as one-by-one processing.
        ''' </summary>
        Public Enum EnumGroupProcessingStyle
            Process_One_by_One = 0
            Process_in_Parallel = 1
        End Enum

        ''' <summary>
        ''' Friend rather than Public, so it is visible only inside the assembly even though it
        ''' carries display metadata. No initializer is given, so it starts as Nothing.
        ''' </summary>
        <Display(GroupName:="EOD", Description:="Specifies a symbol to be applied to all orders in a robot group. If this value is empty no symbols will be overridden. WARNING!!! Be very careful with this setting. Applying symbols at the group level should thoroughly tested in a practice environment.", AutoGenerateField:=True)>
        Friend Property Symbol As String

        '##########################################################################################################################################################################

        <Display(GroupName:="EOD", Name:="Post Entry Trade", Description:="Specifies the action to take once an entry trade successfully submitted.", AutoGenerateField:=True)>
        Public Property AfterRobotCompletesEntryTrade As EnumAfterTradeAction = EnumAfterTradeAction.Continue_Running

        '##########################################################################################################################################################################

        <Display(GroupName:="EOD", Name:="Post Exiting Trade", Description:="Specifies the action to take once an exiting trade successfully submitted.", AutoGenerateField:=True)>
        Public Property AfterRobotCompletesExitTrade As EnumAfterTradeAction = EnumAfterTradeAction.Continue_Running

        '#########################################################################################################################################################################

        <Range(0, 100, ErrorMessage:="Range 0 - 100")>
        <Display(GroupName:="EOD", Name:="Maximum Robots trading at once", Description:="Specifies the maximum robots allowed to be trading at the same time. Zero means no limit.", AutoGenerateField:=True)>
        Public Property MaxRobotsAllowedTradingAtOnce As Integer = 0

        ''' <summary>
        ''' Same private counter pattern as the global class: it starts at zero and is only ever set
        ''' back to zero by the clear method below.
        ''' </summary>
        Private MaxRobotsAllowedTradingNow As Integer = 0
        ''' <summary>
        ''' Resets this group's counter alone; the global configuration's counter is a separate
        ''' field cleared by its own method.
        ''' </summary>
        Friend Sub ClearMaxRobotsAllowedTradingAtOnceFlag()
            MaxRobotsAllowedTradingNow = 0
        End Sub

        ''' <summary>
        ''' No initializer is given, so the value starts at the enum default of zero, which is
        ''' Process_One_by_One.
        ''' </summary>
        <Display(GroupName:="EOD", Description:="Determines how robots are processed.", AutoGenerateField:=True)>
        Public Property Group_Processing_Style As EnumGroupProcessingStyle

        ''' <summary>
        ''' Overrides the base Clean; for a group it only resets the trading counter and leaves the
        ''' group's settings as they are.
        ''' </summary>
        Friend Overrides Sub Clean()
            ClearMaxRobotsAllowedTradingAtOnceFlag()
        End Sub

    End Class


    ''' <summary>
    ''' Per-robot settings holder covering permission handling, failure and trade limits, post-trade
    ''' actions, priority, interval restrictions and timing.
    ''' </summary>
    <Bindable(True)>
    <Serializable()>
    Public NotInheritable Class RobotLocalConfiguration
        Inherits RobotConfigurationBase

        Friend Max As Object


        ''' <summary>
        ''' Numeric values rise as priority falls, from Highest = 1 to Lowest = 7. An ascending sort
        ''' on the raw value therefore puts Highest first; for example, Highest (1) sorts before
        ''' Normal (4).
        ''' </summary>
        Public Enum EnumRobotPriority
            Highest = 1
            Higher = 2
            High = 3
            Normal = 4
            Low = 5
            Lower = 6
            Lowest = 7
        End Enum

        ''' <summary>
        ''' Members and numbers match EnumPostTradeActionAutoUse one for one (Take_Offline = 1,
        ''' Place_Online = 2, Dock = 3). A numeric conversion between the two enums keeps the
        ''' meaning. No member is zero.
        ''' </summary>
        Public Enum EnumPostTradeAction
            Take_Offline = 1
            Place_Online = 2
            Dock = 3
        End Enum

        ''' <summary>
        ''' Used only by the permission-denied and permission-timeout properties below; its values
        ''' mirror EnumPostTradeAction exactly.
        ''' </summary>
        Public Enum EnumPostTradeActionAutoUse
            Take_Offline = 1
            Place_Online = 2
            Dock = 3
        End Enum

        ''' <summary>
        ''' FormSeparator starts the Permission section, and the Order values 200 to 203 keep the
        ''' four permission settings together and in sequence.
        ''' </summary>
        <FormSeparator("Permission")>
        <Display(GroupName:="Permission", Description:="Specifies the robot order requires permission to execute trade. This permission may be granted by message box or remotely via email.", Order:=200)>
        Public Property Permission_Required As garleDor.Security.PermissionRequest.EnumRequestType = CType(0, garleDor.Security.PermissionRequest.EnumRequestType)

        <Display(GroupName:="Permission", Description:="Specifies the action to take if permission was denied.", Order:=201)>
        Public Property Permission_Denied_Action As EnumPostTradeActionAutoUse = EnumPostTradeActionAutoUse.Take_Offline

        ''' <summary>
        ''' Stored as given, with no sign normalisation or range attribute, unlike the two time
        ''' properties further down; the default is 5.
        ''' </summary>
        <Display(GroupName:="Permission", Description:="Specifies amount of time in minutes an order can be pending waiting for permission. Zero denotes no limit.", Order:=202)>
        Public Property Permission_Pending_TimeOut_In_Minutes As Decimal = 5

        <Display(GroupName:="Permission", Description:="Specifies the action to take if permission pending times out.", Order:=203)>
        Public Property Permission_Pending_TimeOut_Action As EnumPostTradeActionAutoUse = EnumPostTradeActionAutoUse.Take_Offline

        '##################################################################################################################################################

        <Range(0, 10000, ErrorMessage:="Range 0 - 10,000")>
        <Display(GroupName:="Fails", Name:="Max Failed Trades", Description:="Specifies the maximum losing trades allowed before robot is taken offline.", Order:=99)>
        Public Property MaxFailedTrades As Integer = 0

        '##################################################################################################################################################

        <Display(GroupName:="", Name:="Successful Trade Action", Description:="Specifies the action the robot will take if trade is successful.", Order:=1)>
        Public Property SuccessfulTradeAction As EnumPostTradeAction = EnumPostTradeAction.Place_Online

        ''' <summary>
        ''' Shares Order 1 with the other post-trade and priority settings, so display order among
        ''' them depends on how the consumer breaks ties.
        ''' </summary>
        <Display(GroupName:="", Description:="Specifies the action the robot will take if trade is cancelled.", Order:=1)>
        Public Property Cancelled_Trade_Action As EnumPostTradeAction = EnumPostTradeAction.Take_Offline

        ''' <summary>
        ''' Friend scope keeps this action out of the public surface even though it has display
        ''' metadata; the default is Take_Offline.
        ''' </summary>
        <Display(GroupName:="", Name:="Close Position Trade Action", Description:="Specifies the action the robot will take when a position is closed manually.", Order:=1)>
        Friend Property ClosePositionTradeAction As EnumPostTradeAction = EnumPostTradeAction.Take_Offline

        '#################################################################################################################################################
        <Display(GroupName:="", Description:="Specifies the order in which a robot candidate will take precedence.", Order:=1)>
        Public Property Priority As EnumRobotPriority = EnumRobotPriority.Normal

        ''' <summary>
        ''' Plain Integer with a default of 1 and no range attribute, so the property stores zero
        ''' and negative values unchanged.
        ''' </summary>
        <Display(GroupName:="", Description:="Adds an additional methods for specifying priority. Note :'Priority Index' is multiplied with calculation of 'Priority' setting to yield final ranking of priority. A setting of zero will nullify any priority setting. Larger numbers have less priority", Order:=1)>
        Public Property Priority_Index As Integer = 1

        '###################################################################################################################################################
        <Range(0, 10000, ErrorMessage:="Range 0 - 10,000")>
        <Display(GroupName:="", Name:="Max Number of Trades", Description:="Specifies the maximum trades allowed before robot is taken offline. Zero means no limit.", Order:=2)>
        Public Property MaxNoOfTradesPerDay As Integer = 0

        '##################################################################################################################################################

        <Display(GroupName:="", Description:="Specifies the robot can not trade the same interval it just traded .", Order:=2)>
        Public Property Avoid_the_Same_Interval As Boolean

        '#####################################################################################################################################################

        <Display(GroupName:="", Description:="Minimum interval a robot can trade. 'Avoid the Same Interval' must be checked.", Order:=2)>
        Public Property Minimal_Trade_Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
            Get
                Return _Minimal_Trade_Interval
            End Get
            Set
                ' Caps the interval at one day. When IntervalToTicks ranks the requested value
                ' above Day1, Day1 is stored instead; any value at or below Day1 passes through
                ' unchanged.
                If Data.HistoricalDataPointChain.IntervalToTicks(Value) > Data.HistoricalDataPointChain.IntervalToTicks(Data.HistQuoteDataBaseRequest.EnumBarInterval.Day1) Then Value = Data.HistQuoteDataBaseRequest.EnumBarInterval.Day1
                ' Assigns the possibly capped value, so the getter never returns an interval that
                ' IntervalToTicks ranks longer than Day1.
                _Minimal_Trade_Interval = Value
            End Set
        End Property
        ''' <summary>
        ''' The field initializer bypasses the setter, so the Sec1 default is stored without going
        ''' through the Day1 cap.
        ''' </summary>
        Private _Minimal_Trade_Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval = Data.HistQuoteDataBaseRequest.EnumBarInterval.Sec1

        '#####################################################################################################################################################

        <Display(GroupName:="", Name:="Time Between Trades (Minutes)", Description:="Minimum time between trades by the same robot. Zero means no limit. Decimal values are valid.", Order:=3)>
        <Range(0, 500000, ErrorMessage:="Range 0 - 500,000")>
        Public Property MinTimeBetweenTrades As Decimal
            Get
                Return _MinTimeBetweenTrades
            End Get
            Set
                ' Stores the magnitude, so a negative entry flips sign: setting -2.5 stores 2.5.
                ' The setter does not apply the 500,000 bound from the Range attribute, so 600000
                ' is stored as 600000.
                _MinTimeBetweenTrades = Math.Abs(Value)
            End Set
        End Property
        ''' <summary>
        ''' Zero default, which the display description treats as no minimum gap between trades.
        ''' </summary>
        Private _MinTimeBetweenTrades As Decimal = 0.0D

        '###########################################################################################################################################################

        <Display(GroupName:="", Name:="Max Pending Time (Minutes)", Description:="Maximum time a trade can be pending before it is cancelled and the robot is placed back online. Zero means no limit. Decimal values are valid.", Order:=3)>
        <Range(0, 500000, ErrorMessage:="Range 0 - 500,000")>
        Public Property MaxTradeOpenTime As Decimal
            Get
                Return _MaxTradeOpenTime
            End Get
            Set
                ' As with MinTimeBetweenTrades, the sign is discarded: -3 is stored as 3, and the
                ' value is never clamped to the Range upper bound.
                _MaxTradeOpenTime = Math.Abs(Value)
            End Set
        End Property
        ''' <summary>
        ''' Zero default, under which UseMaxTradeOpenTimeExpiration returns False.
        ''' </summary>
        Private _MaxTradeOpenTime As Decimal = 0.0D

        '###################################################################################################################################################
        Friend Function UseMaxTradeOpenTimeExpiration() As Boolean
            ' Because the setter stores absolute values, the stored time is never negative, so
            ' this is False only for exactly zero. Setting -3 stores 3 and returns True; setting 0
            ' returns False.
            Return (MaxTradeOpenTime > 0.0D)
        End Function

        '###################################################################################################################################################

    End Class

End Namespace
