' Holds the serializable settings for an order utility that can place an entry limit leg, a stop
' leg, or both, plus optional limits on the entry-to-stop price gap and on the money at risk. When
' the form reports a change to Stop_Type, GetDataFormDisplayRules uses the chosen stop type to
' decide which candle-window or critical-point settings are shown. IsValid accepts an instance
' only when the base checks pass and at least one of the two legs is switched on.
Imports garleDor.Attributes

<Serializable>
Public NotInheritable Class Order_Dynamic_Entry_Stop_ManagementInput

    Inherits Addin.StrategyUtilityInput
    Implements Interfaces.IGenerateDataFormDisplayRules, Interfaces.IHistoricalDataWindowSelection

#Region "Enumerations"

    ''' <summary>
    ''' The members have explicit, non-sequential values. Each member is stored as its integer
    ''' value, so renumbering one would change the meaning of saved settings. Only the Last_* and
    ''' critical-point members change which fields the form shows.
    ''' </summary>
    Public Enum EnumStopType As Integer

        Last_Lowest_Point_in_x_Candles = 0
        Last_Highest_Point_in_x_Candles = 1
        Last_Mid_Point_in_x_Candles = 4

        First_Lowest_Point_in_x_Candles = 2
        First_Highest_Point_in_x_Candles = 3
        First_Mid_Point_in_x_Candles = 6

        Last_Critical_Point_Below_Current_Price = 20
        Last_Critical_Point_Above_Current_Price = 21
    End Enum

    Public Enum EnumStopApplicationBehavior As Integer
        Adjust_First_Stop_Found_Or_Create_New_Stop
        Create_New_Stop
    End Enum

    Public Enum EnumEntryType As Integer
        Limit_At_Last
        Limit_At_Ask
        Limit_At_Bid
        Limit_At_Midpoint
        Limit_At_Midpoint_If_Last_is_Outside_Spread
    End Enum

    Public Enum EnumRiskConstraintType As Integer

        Total_Allocation_At_Entry
        Total_Entry_to_Stop_Loss_Risk

    End Enum

    Public Enum EnumRelativePriceConstraintsType As Integer

        Lock_Stop
        Lock_Entry

    End Enum

#End Region

#Region "Stop Properties"

    ''' <summary>
    ''' Overridden only to add the hide attribute, so the symbol is not offered as an editable field
    ''' on this form.
    ''' </summary>
    <HideFormMemberAttribute> Overrides Property Symbol As String

    ''' <summary>
    ''' Apply or Remove Entry Leg Settings
    ''' </summary>
    <FormSeparatorAttribute("Entry Leg")> Property Apply_Entry_Leg_Settings As Boolean

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the price type that set limit price.")>
    Property Entry_Type As EnumEntryType

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies offset value.")>
    Property Entry_Offset_Value As Single

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies offset unit.")>
    Property Entry_Price_Offset_Unit As Enums.EnumAmountUnit = Enums.EnumAmountUnit.Price

    <System.ComponentModel.DataAnnotations.Display(Description:="After limit calculations are made, the final adjustment converts the entry limit order to a market order.")>
    Property Convert_To_Market_Order As Boolean

    ''' <summary>
    ''' Apply or Remove Stop Leg Settings
    ''' </summary>
    <FormSeparatorAttribute("Stop Leg")> Property Apply_Stop_Leg_Settings As Boolean

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies how the stop will be created or adjusted.")>
    Property Application_Behavior As EnumStopApplicationBehavior

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the price type that would trigger the stop.")>
    Property Stop_Trigger As Abstracts.CommonShared.EnumQuotePriceType

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the accuracy of candlestick calculation of critical points. Higher numbers yield a coarse set of data points, while lower number yield a refined data set.")>
    Property Critical_Point_Tolerance As Double = 5 / 10

    ''' <summary>
    ''' The display-trigger attribute marks this property as the one whose changes lead to
    ''' GetDataFormDisplayRules being called with its name.
    ''' </summary>
    <FormDisplayTrigger> Property Stop_Type As EnumStopType

#Region "Historical Candle Selection"

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies ending position of historical candle selection. Zero denotes no ending selection, while 5 equals 5 candles in the past.")>
    Property Selection_Window_Size As Integer = 3 Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies starting position of historical candle selection. Zero denotes current candle, while 3 equals 3 candles in the past.")>
    Property Selection_Shift As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift

#End Region

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies offset unit.")>
    Property Stop_Price_Offset_Unit As Enums.EnumAmountUnit

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies offset value.")>
    Property Stop_Offset_Value As Single

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the price to observe when calculating various candlestick data points.")>
    Property Candle_Price_Type As Data.HistoricalDataPoint.EnumPricePointType

    <FormSeparatorAttribute("Stop Leg")>
    Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval = Data.HistQuoteDataBaseRequest.EnumBarInterval.OneMinute

    <FormSeparatorAttribute("Stop Leg")>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan = Data.HistQuoteDataBaseRequest.EnumBarTimeSpan.Day

    <System.ComponentModel.DataAnnotations.Display(Description:="This setting will drop all associated strategies before placing the sell order. Other wise strategies are left in tact.")>
    Property Drop_All_Strategies As Boolean


#End Region

#Region " Price & Quantity Constraints "

    ''' <summary>
    ''' Apply or remove constraints on the relative price between entry and stop
    ''' </summary>
    <FormSeparatorAttribute("Relative Price Constraints")> Property Apply_Relative_Price_Constraints As Boolean

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies how the relative price constraint will be applied.")>
    Property Relative_Price_Constraint_Type As EnumRelativePriceConstraintsType
    <System.ComponentModel.DataAnnotations.Display(Description:="Represents the minimum value of the difference between the entry and stop prices.")>
    Property Minimum_Relative_Price As Single
    <System.ComponentModel.DataAnnotations.Display(Description:="Represents the maximum value of the difference between the entry and stop prices.")>
    Property Maximum_Relative_Price As Single
    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies offset unit.")>
    Property Relative_Price_Unit As Enums.EnumAmountUnit

    ''' <summary>
    ''' Apply or remove constraints on the proper risk allocation of trade
    ''' </summary>
    <FormSeparatorAttribute("Quantity Management")> Property Apply_Quantity_Risk_Constraints As Boolean

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the type of adjustment that should be made in order to properly constrain risk.")>
    Property Quantity_Risk_Type As EnumRiskConstraintType = EnumRiskConstraintType.Total_Entry_to_Stop_Loss_Risk

    <System.ComponentModel.DataAnnotations.Display(Description:="The minimum amount of money to put at risk.")>
    Property Minimum_Quantity_Risk As Decimal
    <System.ComponentModel.DataAnnotations.Display(Description:="The maximum amount of money to put at risk.")>
    Property Maximum_Quantity_Risk As Decimal

#End Region

    ''' <summary>
    ''' Builds the show and hide lists for one property change. Only a Stop_Type change has any
    ''' effect, and the result depends on the current value of Stop_Type when the call is made.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim Rule As New Rules.DataFormDisplayRule
        Dim HideList As New List(Of String)
        Dim ShowList As New List(Of String)

        Select Case PropertyName

            Case NameOf(Stop_Type)

                ' The two lists are named for the Last_* case. The critical-point case below uses
                ' them with their roles swapped.
                ShowList.AddRange(New String() {NameOf(Selection_Window_Size), NameOf(Selection_Shift)})

                HideList.AddRange(New String() {NameOf(Critical_Point_Tolerance)})

                ' The First_* stop types match no case, so for them the rule is returned empty and
                ' the form's visibility stays unchanged.
                Select Case Stop_Type

                    Case EnumStopType.Last_Mid_Point_in_x_Candles,
                    EnumStopType.Last_Highest_Point_in_x_Candles,
                    EnumStopType.Last_Lowest_Point_in_x_Candles

                        Rule.ShowProperties.AddRange(ShowList)
                        Rule.HideProperties.AddRange(HideList)

                    Case EnumStopType.Last_Critical_Point_Above_Current_Price,
                         EnumStopType.Last_Critical_Point_Below_Current_Price

                        ' For a critical-point stop the window and shift are hidden and the
                        ' tolerance is shown, which is the reverse of the Last_* case.
                        Rule.HideProperties.AddRange(ShowList)
                        Rule.ShowProperties.AddRange(HideList)

                End Select

        End Select

        ' Any other property name, or an unmatched stop type, returns a new rule whose lists are
        ' empty.
        Return Rule

    End Function


    Overrides ReadOnly Property SubTitle As String
        Get
            ' The subtitle is whatever title the base class builds automatically from the input.
            Return MyBase.GetAutoInputTitle()
        End Get
    End Property

    Overrides Function IsSafeRequest() As Boolean
        ' Returns True for every instance without looking at any of the settings.
        Return True
    End Function

    Overrides Function IsValid() As Boolean
        ' AndAlso skips the leg flags when the base check already fails. For example, with both
        ' Apply_Entry_Leg_Settings and Apply_Stop_Leg_Settings False, the result is False even if
        ' the base check passes.
        Return MyBase.IsValid AndAlso (Apply_Entry_Leg_Settings OrElse Apply_Stop_Leg_Settings)
    End Function

End Class
