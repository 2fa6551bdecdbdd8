' Holds the user-editable settings for placing, adjusting or modifying an order leg: symbol,
' account, quantity, order action, price source, offsets, ATR window and price rounding. The
' framework shows them on a data form grouped by the FormSeparator attributes.
' GetDataFormDisplayRules is the core logic: for each trigger property it builds a rule naming
' which related properties to show or hide, based on the trigger's current value. Several triggers
' combine the rules of the others. GetTemplateFiles and GetCustomDataFormList fill the
' Order_Template list from order files on disk, and the add/remove handler pair wires that list's
' ComboBox. ATR_Interval and ATR_Time_Span are visible proxies for the hidden Interval and
' Time_Span overrides, so both pairs always hold the same values.
Imports garleDor.Abstracts
Imports garleDor.Abstracts.CommonShared
Imports garleDor.Abstracts.MarketMath
Imports garleDor.Abstracts.OrderBase
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Data.HistQuoteDataBaseRequest
Imports garleDor.Enums
Imports garleDor.Interfaces
Imports garleDor.Rules
Imports garleDor.Security
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports System.Windows.Controls
Imports garleDor.Data.HistoricalDataPoint

''' <summary>
''' Binary serialization stores enum properties by their underlying numbers, so reordering or
''' renumbering the nested enums changes the meaning of saved settings.
''' </summary>
<Serializable>
Public Class Buy_Manager_SimpleInput
    Inherits StrategyUtilityInput
    Implements ICreateCustomDataFormList, IGenerateDataFormDisplayRules, IHandleDataFormControlEvents, IHistoricalDataWindowSelection

    ''' <summary>
    ''' The icon depends only on Order_Directive: Modify_Order gets the modify icon, and every other
    ''' directive, including Adjust_Order_Leg_Only, gets the plain order icon.
    ''' </summary>
    Public Overrides Function GetIconName(AddinInfo As AddinClassInfo) As String
        Select Case Order_Directive
            Case EnumOrderDirective.Modify_Order
                Return "Addin_Order_Modify.png"
            Case Else
                Return "Addin_Order.png"
        End Select
    End Function


    ''' <summary>
    ''' These three flags start the Behavior section. Only Deactive_Associated_Leg has a default of
    ''' True; the two Disassociate flags and Unlink_Order start as False.
    ''' </summary>
    <FormSeparator("Behavior")>
    <Display(Name:="Deactivate Order Leg",
        Description:="Disables order leg from further actions. Yet it will continue to process child orders. Suggested setting is 'True'.")>
    Public Property Deactive_Associated_Leg As Boolean = True
    <Display(Description:="Disassociates new order with previous spawning order. Suggested setting is 'True'.")>
    Public Property Disassociate_With_Orignal_Order As Boolean
    <Display(Description:="Disassociates new order with previous spawning robot order. Suggested setting is 'True'.")>
    Public Property Disassociate_With_Orignal_Robot_Order_Info As Boolean
    <Display(Description:="Break the relative price association relation to parent.")>
    Public Property Unlink_Order As Boolean


    ''' <summary>
    ''' Each of the seven properties marked FormDisplayTrigger has a matching case in
    ''' GetDataFormDisplayRules. Adding a trigger without a case there yields an empty rule for it.
    ''' For this one, the template fields show only for Place_Order_Directly_From_Order_Template,
    ''' Order_Source shows only for Modify_Order, and the account fields show for every other
    ''' directive.
    ''' </summary>
    <FormDisplayTrigger>
    <DataFormAltersFormSeparator>
    <FormSeparator("Order")>
    Public Property Order_Directive As EnumOrderDirective = EnumOrderDirective.Place_Order_Directly
    Public Property Order_Source As EnumOrderSource
    ''' <summary>
    ''' The choices for this list come from GetCustomDataFormList: each key is an order file's full
    ''' path and each display text is its file name. The control events are wired through
    ''' AddDataFormEventHandler.
    ''' </summary>
    <EmitDataFormControlEvents>
    <GeneratesCustomListOnDataForm>
    Public Property Order_Template As String
    <HideFormMember>
    Public Property Order_Template_Data As String
    <Display(Description:="Overrides template symbol information with symbol settings from source order.")>
    Public Property Sync_Symbol As Boolean = True
    <Display(Description:="Overrides template shares/lots information with quantities settings from source order.")>
    Public Property Sync_Shares_Lots As Boolean = True


    ''' <summary>
    ''' Each Apply_* flag in this and the following sections is paired with the value beneath it.
    ''' </summary>
    <FormSeparator("Symbol")>
    Public Property Apply_Symbol As Boolean
    ''' <summary>
    ''' Symbol also begins the SubTitle text, ahead of the formatted fields.
    ''' </summary>
    Public Overrides Property Symbol As String


    <FormSeparator("Account")>
    Public Property Apply_Account As Boolean
    <DisplayAsAccountList>
    Public Property AccountID As String


    <FormSeparator("Quantity")>
    Public Property Apply_Quantity As Boolean
    <Display(Name:="Quantity",
        Description:="Shares / lots or money amount.")>
    Public Property orderedQuantity As Single
    <Display(Description:="Specifies the type of conversion applied to shares or lots. By_Shares_or_Lots = no conversion, By_Dollar_Amount = conversion to shares or lots from a money amount.")>
    <FormDisplayTrigger>
    Public Property Conversion_Type As EnumShareConversionType
    ''' <summary>
    ''' Convert_Using, Rounding and Rounding_Digits are shown only when Conversion_Type is
    ''' By_Dollar_Amount. The literals 0 and 1 select the enum members with those underlying values.
    ''' </summary>
    <Display(Description:="Specifies the price type to use as a conversion basis.")>
    Public Property Convert_Using As EnumQuotePriceType = 0
    Public Property Rounding As EnumShareConversionTypeRoundingDirection = 1
    <Display(Description:="Rounds to the digit. 1 denotes, 1 10th. Suggested setting is zero.")>
    Public Property Rounding_Digits As Integer


    <FormSeparator("Order Action")>
    Public Property Apply_Order_Action As Boolean
    <Display(Name:="Order Action")>
    Public Property orderAction As enumOrderAction = enumOrderAction.Order_Default
    Public Property Apply_Order_Term As Boolean
    Public Property Order_Term As EnumOrderTerm = EnumOrderTerm.Trade_Session

    <FormDisplayTrigger>
    <Display(Description:="Specifies the broker to fill 'ALL or NONE' of the shares / lots. Warning : Please review your brokers rules and restrictions regarding AON orders. If the broker has special rules i.e. minimal shares, if not met the order may be rejected.")>
    Public Property All_Or_None As Boolean
    ''' <summary>
    ''' Shown only while All_Or_None is True. The default minimum is 300.
    ''' </summary>
    <Display(Description:="Enter the 'All or None' minimum as specified by your broker. The 'All Or None' setting will be set to false if this minimum is not met. Zero denotes the helper will not be applied.")>
    Public Property All_Or_None_Helper As Integer = 300

    <FormSeparator("Price Details")>
    <Display(Description:="Applies price type to target order. If false, the price type of the original source order leg will be used.")>
    Public Property Apply_Price_Type As Boolean = True
    <FormDisplayTrigger>
    <Display(Name:="Price Source",
        Description:="Specifies the price source that sets limit price.")>
    Public Property Price_Type As EnumEntryType
    <Display(Description:="Specifies the price type that set limit price.")>
    <FormDisplayTrigger>
    Public Property Execution_Type As EnumLimitSTOPType
    <Display(Description:="All Offset values will be multiplied by -1 if the base order's action is short.")>
    Public Property Auto_Invert_Offset As Boolean
    <Display(Description:="Specifies offset value.")>
    Public Property Stop_Offset As Single
    Public Property Limit_Offset_Type As LimitOffsetType
    <Display(Name:="Limit Offset",
        Description:="Specifies offset value.")>
    Public Property Offset_Value As Single
    <Display(Description:="Specifies offset unit.")>
    <FormDisplayTrigger>
    Public Property Offset_Unit As EnumAmountUnitAdvanced
    <Display(Description:="Determines how the ATR is calculated.")>
    Public Property ATR_Source_Type As HistoricalDataPoint.EnumTrueRangeType = HistoricalDataPoint.EnumTrueRangeType.Custom
    <Display(Description:="Specifies the method used to calculate the value.")>
    Public Property ATR_Average_Type As EnumMathAverageType

    ''' <summary>
    ''' Backing field for the ATR window length; a new instance starts with a window of 5 candles.
    ''' </summary>
    Private _ATR_Selection_Size As Integer = 5
    <Display(Description:="Specifies the size of the amount of candles used to determine the ATR.")>
    Public Property Selection_Window_Size As Integer Implements IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _ATR_Selection_Size
        End Get
        Set(value As Integer)
            _ATR_Selection_Size = value
        End Set
    End Property

    ''' <summary>
    ''' Backing field for the window shift; it starts at 0, and no range check is applied in the
    ''' setter.
    ''' </summary>
    Private _ATR_Selection_Shift As Integer
    <Display(Description:="Specifies the amount of candles from the current candle to begin ATR selection from.")>
    Public Property Selection_Shift As Integer Implements IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return _ATR_Selection_Shift
        End Get
        Set(value As Integer)
            _ATR_Selection_Shift = value
        End Set
    End Property

    <Display(Description:="Constrains calculated ATR to a minimum value.")>
    Public Property ATR_Minimum As Decimal
    <Display(Description:="Constrains calculated ATR to a maximum value.")>
    Public Property ATR_Maximum As Decimal
    ''' <summary>
    ''' The real Interval is hidden from the form, so this property is the only place on the form to
    ''' edit it. Reads and writes pass straight through.
    ''' </summary>
    <Display(Name:="Interval")>
    Public Property ATR_Interval As EnumBarInterval
        Get
            Return Interval
        End Get
        Set(value As EnumBarInterval)
            Interval = value
        End Set
    End Property
    ''' <summary>
    ''' Same pass-through for Time_Span, which is also hidden on the form.
    ''' </summary>
    <Display(Name:="Time_Span")>
    Public Property ATR_Time_Span As EnumBarTimeSpan
        Get
            Return Time_Span
        End Get
        Set(value As EnumBarTimeSpan)
            Time_Span = value
        End Set
    End Property
    <Display(Description:="Specifies offset value.")>
    Public Property Candle_Price_Source As HistoricalDataPoint.EnumPricePointType

    ''' <summary>
    ''' Backing field for Candle_Index; the setter keeps it at zero or above.
    ''' </summary>
    Private _Candle_Index As Integer
    <Display(Description:="Used to select the candle. 0 denotes current candle. 1 denotes the previous candle.")>
    Public Property Candle_Index As Integer
        Get
            Return _Candle_Index
        End Get
        Set(value As Integer)
            ' Negative indexes are clamped rather than rejected: setting -3 stores 0, the current
            ' candle.
            If value < 0 Then
                value = 0
            End If
            _Candle_Index = value
        End Set
    End Property
    ''' <summary>
    ''' When True, the four Constraint_* properties below are shown; otherwise they are hidden.
    ''' </summary>
    <FormDisplayTrigger>
    <Display(Description:="Specifies the limit price to be constrained use various constraining criteria.")>
    Public Property Apply_Contraint As Boolean
    <Display(Description:="Specifies a price type to use as constraint base.")>
    Public Property Constraint_Price_Source As EnumQuotePriceType
    <Display(Description:="Specifies constraint offset value.")>
    Public Property Constraint_Offset_Value As Single
    <Display(Description:="Specifies constraint offset unit.")>
    Public Property Constraint_Offset_Unit As EnumAmountUnitAdvanced
    ''' <summary>
    ''' Per its own description, with a pre-constraint limit of 5.13, a constraining price of 5.10
    ''' and 'Greater Than', the limit becomes 5.10.
    ''' </summary>
    <Display(Description:="Constraint operator used to compare the pre-constraint limit price to constrained limit price. Example : If the limit price was original set at 5.13 and the dynamic constraining price was calculated at 5.10 with an operator a 'Greater Than', the limit price would be constrained to 5.10.")>
    Public Property Constraint_Operator As EnumOperatorTypes_One_Operator


    ''' <summary>
    ''' Limit and stop prices each carry their own tick-rounding choice.
    ''' </summary>
    <FormSeparator("Price Rounding")>
    Public Property Limit_Price_Rounding As enumPrice_Rounding
    Public Property Stop_Price_Rounding As enumPrice_Rounding

    ''' <summary>
    ''' Hidden here because ATR_Interval and ATR_Time_Span expose the same values on the form.
    ''' </summary>
    <HideFormMember>
    Public Overrides Property Interval As EnumBarInterval
    <HideFormMember>
    Public Overrides Property Time_Span As EnumBarTimeSpan


    ''' <summary>
    ''' Hidden from the form even though it opens the Security &amp; Control section.
    ''' </summary>
    <Display(Description:="Appends permission based services to order.")>
    <FormSeparator("Security & Control")>
    <HideFormMember>
    Public Property Permission_Request_Type As PermissionRequest.EnumRequestType

    ''' <summary>
    ''' A new rule is built on each call, and an unrecognized PropertyName returns an empty rule.
    ''' The list named oHidePropertyNames is only a working group of names; each case then adds it
    ''' either to ShowProperties or to HideProperties.
    ''' </summary>
    Public Overridable Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim oGenerateDisplayRule As New DataFormDisplayRule
        Dim oDisplayPropertyNames As New List(Of String)
        Dim oHidePropertyNames As New List(Of String)
        Select Case PropertyName

            ' This case is matched by a string literal rather than NameOf, so renaming
            ' Conversion_Type also requires editing this text.
            Case "Conversion_Type"
                oHidePropertyNames.AddRange({NameOf(Convert_Using), NameOf(Rounding), NameOf(Rounding_Digits)})
                Select Case Me.Conversion_Type
                    Case EnumShareConversionType.By_Dollar_Amount
                        oGenerateDisplayRule.ShowProperties.AddRange(oHidePropertyNames)
                    Case Else
                        oGenerateDisplayRule.HideProperties.AddRange(oHidePropertyNames)
                End Select

            Case NameOf(Order_Directive)
                oHidePropertyNames.AddRange({NameOf(Order_Template), NameOf(Sync_Symbol), NameOf(Sync_Shares_Lots)})
                Select Case Me.Order_Directive
                    Case EnumOrderDirective.Place_Order_Directly_From_Order_Template
                        oGenerateDisplayRule.ShowProperties.AddRange(oHidePropertyNames)
                    Case Else
                        oGenerateDisplayRule.HideProperties.AddRange(oHidePropertyNames)
                End Select
                ' The group list is cleared because the same lists are reused for the two toggle
                ' groups that follow.
                oHidePropertyNames.Clear()
                oDisplayPropertyNames.AddRange({NameOf(Apply_Account), NameOf(AccountID)})
                ' Apply_Account and AccountID receive True unless the directive is Modify_Order,
                ' and Order_Source receives the opposite condition, so exactly one of the two
                ' groups gets True.
                oGenerateDisplayRule.AddToogleType(oDisplayPropertyNames, (Me.Order_Directive <> EnumOrderDirective.Modify_Order))
                oDisplayPropertyNames.Clear()
                oDisplayPropertyNames.AddRange({NameOf(Order_Source)})
                oGenerateDisplayRule.AddToogleType(oDisplayPropertyNames, Me.Order_Directive = EnumOrderDirective.Modify_Order)


            Case NameOf(Offset_Unit)
                ' All eight ATR settings form one group. It is shown only for
                ' AverageTrueRange_Dollar and hidden for every other unit.
                oHidePropertyNames.AddRange({NameOf(ATR_Average_Type), NameOf(ATR_Source_Type)})
                oHidePropertyNames.AddRange({NameOf(Selection_Shift), NameOf(Selection_Window_Size)})
                oHidePropertyNames.AddRange({NameOf(ATR_Interval), NameOf(ATR_Time_Span)})
                oHidePropertyNames.AddRange({NameOf(ATR_Minimum), NameOf(ATR_Maximum)})
                Select Case Me.Offset_Unit
                    Case EnumAmountUnitAdvanced.AverageTrueRange_Dollar
                        oGenerateDisplayRule.ShowProperties.AddRange(oHidePropertyNames)
                    Case Else
                        oGenerateDisplayRule.HideProperties.AddRange(oHidePropertyNames)
                End Select

            Case NameOf(Apply_Contraint)
                oHidePropertyNames.AddRange({NameOf(Constraint_Price_Source), NameOf(Constraint_Offset_Unit), NameOf(Constraint_Operator), NameOf(Constraint_Offset_Value)})
                Select Case Me.Apply_Contraint
                    Case True
                        oGenerateDisplayRule.ShowProperties.AddRange(oHidePropertyNames)
                    Case Else
                        oGenerateDisplayRule.HideProperties.AddRange(oHidePropertyNames)
                End Select

            Case NameOf(Execution_Type)
                ' Auto_Invert_Offset is toggled with Price_Type's integer value, which is 0 only
                ' for Market.
                oGenerateDisplayRule.AddToogleType(New List(Of String)({NameOf(Auto_Invert_Offset)}), CInt(Me.Price_Type))
                ' Market hides all three offset fields whatever Execution_Type holds. For other
                ' sources: Limit shows only Offset_Value, Stop shows only Stop_Offset, and
                ' Stop_Limit shows both plus Limit_Offset_Type.
                Select Case Me.Price_Type
                    Case EnumEntryType.Market
                        oGenerateDisplayRule.HideProperties.AddRange({NameOf(Stop_Offset)})
                        oGenerateDisplayRule.HideProperties.AddRange({NameOf(Offset_Value)})
                        oGenerateDisplayRule.HideProperties.AddRange({NameOf(Limit_Offset_Type)})
                    Case Else
                        Select Case Me.Execution_Type
                            Case EnumLimitSTOPType.Limit
                                oGenerateDisplayRule.HideProperties.AddRange({NameOf(Stop_Offset)})
                                oGenerateDisplayRule.ShowProperties.AddRange({NameOf(Offset_Value)})
                                oGenerateDisplayRule.HideProperties.AddRange({NameOf(Limit_Offset_Type)})
                            Case EnumLimitSTOPType.Stop
                                oGenerateDisplayRule.ShowProperties.AddRange({NameOf(Stop_Offset)})
                                oGenerateDisplayRule.HideProperties.AddRange({NameOf(Offset_Value)})
                                oGenerateDisplayRule.HideProperties.AddRange({NameOf(Limit_Offset_Type)})
                            Case EnumLimitSTOPType.Stop_Limit
                                oGenerateDisplayRule.ShowProperties.AddRange({NameOf(Offset_Value)})
                                oGenerateDisplayRule.ShowProperties.AddRange({NameOf(Stop_Offset)})
                                oGenerateDisplayRule.ShowProperties.AddRange({NameOf(Limit_Offset_Type)})
                        End Select
                End Select

            ' This case combines three other rules by calling this method recursively with the
            ' current values of Apply_Contraint, Offset_Unit and Execution_Type. The recursion is
            ' one level deep because none of those cases calls back. For Market, every name those
            ' rules show or hide is hidden. Otherwise their show lists are adopted, along with
            ' Execution_Type's hide list.
            Case NameOf(Price_Type)
                oHidePropertyNames.AddRange({NameOf(Offset_Unit), NameOf(Apply_Contraint)})
                Dim oGetDataFormDisplayRules_Apply_Contraint As DataFormDisplayRule = GetDataFormDisplayRules(NameOf(Apply_Contraint))
                Dim oGetDataFormDisplayRules_Offset_Unit As DataFormDisplayRule = GetDataFormDisplayRules(NameOf(Offset_Unit))
                Dim oGetDataFormDisplayRules_Execution_Type As DataFormDisplayRule = GetDataFormDisplayRules(NameOf(Execution_Type))
                Dim oDisplayPropertyNames_Candles As New List(Of String)
                oDisplayPropertyNames_Candles.AddRange({NameOf(Candle_Price_Source), NameOf(Candle_Index)})
                ' Example: with Order_At_Last, Limit execution, a non-ATR unit and Apply_Contraint
                ' False, the rule shows Offset_Unit, Apply_Contraint and Offset_Value. It hides
                ' Stop_Offset, Limit_Offset_Type and the candle group.
                Select Case Me.Price_Type
                    Case EnumEntryType.Market
                        oGenerateDisplayRule.HideProperties.AddRange(oHidePropertyNames)
                        oGenerateDisplayRule.HideProperties.AddRange(oGetDataFormDisplayRules_Apply_Contraint.ShowProperties)
                        oGenerateDisplayRule.HideProperties.AddRange(oGetDataFormDisplayRules_Apply_Contraint.HideProperties)
                        oGenerateDisplayRule.HideProperties.AddRange(oGetDataFormDisplayRules_Offset_Unit.ShowProperties)
                        oGenerateDisplayRule.HideProperties.AddRange(oGetDataFormDisplayRules_Offset_Unit.HideProperties)
                        oGenerateDisplayRule.HideProperties.AddRange(oGetDataFormDisplayRules_Execution_Type.ShowProperties)
                        oGenerateDisplayRule.HideProperties.AddRange(oGetDataFormDisplayRules_Execution_Type.HideProperties)
                    Case Else
                        oGenerateDisplayRule.ShowProperties.AddRange(oHidePropertyNames)
                        oGenerateDisplayRule.ShowProperties.AddRange(oGetDataFormDisplayRules_Apply_Contraint.ShowProperties)
                        oGenerateDisplayRule.ShowProperties.AddRange(oGetDataFormDisplayRules_Offset_Unit.ShowProperties)
                        oGenerateDisplayRule.ShowProperties.AddRange(oGetDataFormDisplayRules_Execution_Type.ShowProperties)
                        oGenerateDisplayRule.HideProperties.AddRange(oGetDataFormDisplayRules_Execution_Type.HideProperties)
                End Select

                ' For candle-relative pricing, Candle_Price_Source, Candle_Index, ATR_Interval and
                ' ATR_Time_Span are shown. The two ATR names are first removed from the hide list
                ' so they are not named as both shown and hidden.
                If Me.Price_Type = EnumEntryType.Order_Relative_to_Candle Then
                    oGenerateDisplayRule.HideProperties.Remove(NameOf(ATR_Interval))
                    oGenerateDisplayRule.HideProperties.Remove(NameOf(ATR_Time_Span))
                    oDisplayPropertyNames_Candles.AddRange({NameOf(ATR_Interval), NameOf(ATR_Time_Span)})
                    oGenerateDisplayRule.ShowProperties.AddRange(oDisplayPropertyNames_Candles)
                Else
                    oGenerateDisplayRule.HideProperties.AddRange(oDisplayPropertyNames_Candles)
                End If
                ' Execution_Type is toggled with Price_Type's integer value, which is 0 only for
                ' Market, matching the Market branch above that hides the offset fields.
                oGenerateDisplayRule.AddToogleType(New List(Of String)({NameOf(Execution_Type)}), CInt(Me.Price_Type))

            ' All_Or_None_Helper is shown only while All_Or_None is True.
            Case NameOf(All_Or_None)
                oHidePropertyNames.AddRange({NameOf(All_Or_None_Helper)})
                Select Case Me.All_Or_None
                    Case True
                        oGenerateDisplayRule.ShowProperties.AddRange(oHidePropertyNames)
                    Case Else
                        oGenerateDisplayRule.HideProperties.AddRange(oHidePropertyNames)
                End Select

        End Select
        Return oGenerateDisplayRule
    End Function

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Symbol is concatenated ahead of the format string and then formatted. For example,
            ' with Symbol "ABC", Apply_Symbol True, Apply_Quantity False, quantity 100,
            ' Apply_Order_Action True and Order_Default, the result is "ABC AS(True) S(ABC)
            ' AQ(False) Q(100) AOA(True) OA(Order_Default) ".
            Return String.Format(Symbol & " AS({0}) S({1}) AQ({2}) Q({3}) AOA({4}) OA({5}) ", Me.Apply_Symbol.ToString, Me.Symbol, Me.Apply_Quantity.ToString, Me.orderedQuantity, Me.Apply_Order_Action.ToString, Me.orderAction.ToString)
        End Get
    End Property

    ''' <summary>
    ''' Returns True regardless of any setting on this object.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Lists the *.ids_Order files in the application's Orders subdirectory. Any exception, such as
    ''' a missing folder, yields an empty list, so the template list simply shows no choices.
    ''' </summary>
    Public Function GetTemplateFiles() As List(Of FileInfo)
        Try
            Return System.IO.Directory.GetFiles(Me.garleDor.SystemInfo.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.Orders), "*.ids_Order").Select(Function(f) New FileInfo(f)).ToList
        Catch ex As Exception
            Return New List(Of FileInfo)
        End Try
    End Function

    ''' <summary>
    ''' PropertyName is not consulted, so every custom list on this form gets the same template
    ''' files. The full path serves as the key and the bare file name as the shown text.
    ''' </summary>
    Public Function GetCustomDataFormList(PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements ICreateCustomDataFormList.GetCustomDataFormList
        Dim gettemplatefile = GetTemplateFiles()
        Return gettemplatefile.Select(Function(f) New KeyValuePair(Of String, String)(f.FullName, f.Name)).ToList
    End Function

    ''' <summary>
    ''' Any control that is not a ComboBox, or is Nothing, raises an exception that the empty Catch
    ''' swallows, so no handler is attached.
    ''' </summary>
    Public Sub AddDataFormEventHandler(c As Object) Implements IHandleDataFormControlEvents.AddDataFormEventHandler
        Try
            AddHandler CType(c, ComboBox).SelectionChanged, AddressOf _RequestNewComObj_SelectionChanged
        Catch : End Try
    End Sub

    ''' <summary>
    ''' AddressOf on the same method and instance produces an equal delegate, so this detaches the
    ''' handler added above. Failures are swallowed the same way.
    ''' </summary>
    Public Sub RemoveDataFormEventHandler(c As Object) Implements IHandleDataFormControlEvents.RemoveDataFormEventHandler
        Try
            RemoveHandler CType(c, ComboBox).SelectionChanged, AddressOf _RequestNewComObj_SelectionChanged
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Errors are cleared before the test, so errors from earlier calls do not carry over. No
    ''' checks of its own are added before HasErrors is read.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Me.Errors.Clear()
        Return Not Me.Errors.HasErrors
    End Function

    Private Sub _RequestNewComObj_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
    End Sub

    ''' <summary>
    ''' The values are explicit and not contiguous, and the display rules compare them as integers.
    ''' Market must stay 0 for the toggles keyed on CInt(Price_Type), and Order_Relative_to_Candle
    ''' (50) enables the candle fields.
    ''' </summary>
    Public Enum EnumEntryType
        Market = 0

        Order_At_Last = 1
        Order_At_Ask = 2
        Order_At_Bid = 3
        Order_At_Midpoint = 4
        Order_At_Midpoint_If_Last_is_Outside_Spread = 5
        Order_At_BID_If_Long_Else_Ask = 6
        Order_At_BID_If_Short_Else_Ask = 7
        Order_At_Last_Entry_Executed_Per_Associated_Order = 10
        Order_At_Last_Exiting_Executed_Per_Associated_Order = 11
        Order_At_Current_Position_With_Same_Symbol_Avg_Price = 13

        Order_Relative_to_Candle = 50

        Order_At_Zero = 60

        Associated_Order_Leg_Limit = 61
        Associated_Order_Leg_STOP = 62
        Associated_Order_Leg_Apply_Limit_and_Stop_Override = 63
    End Enum

    ''' <summary>
    ''' Stop is bracketed because it is a Visual Basic keyword. Each member selects a different
    ''' offset-field layout in the Execution_Type rule.
    ''' </summary>
    Public Enum EnumLimitSTOPType
        Limit
        [Stop]
        Stop_Limit
    End Enum

    ''' <summary>
    ''' Offered on the form only when Order_Directive is Modify_Order.
    ''' </summary>
    Public Enum EnumOrderSource
        Historical_Last_Open_Entering_Trade

        Historical_Last_Open_LONG_Entering_Trade

        Historical_Last_Open_Short_Entering_Trade
    End Enum

    ''' <summary>
    ''' Offered only for Stop_Limit execution, the one case where Limit_Offset_Type is shown.
    ''' </summary>
    Public Enum LimitOffsetType
        Relative_To_Price_Source
        Relative_To_Stop_Price
    End Enum

    ''' <summary>
    ''' These members take implicit values starting at 0 in declaration order, so inserting a member
    ''' shifts the stored numbers of those after it. Place_Order_Directly_From_Order_Template and
    ''' Modify_Order change the form layout, and Modify_Order also changes the icon.
    ''' </summary>
    Public Enum EnumOrderDirective
        Place_Order_By_Adding_To_Current_leg
        Place_Order_By_Adding_To_Root_leg
        Place_Order_Directly
        Place_Order_Directly_From_Order_Template

        Adjust_Order_Leg_Only
        Modify_Order
    End Enum

    ''' <summary>
    ''' Used by both Limit_Price_Rounding and Stop_Price_Rounding; None is the first member, so it
    ''' is their default.
    ''' </summary>
    Public Enum enumPrice_Rounding
        None
        Round_Up_To_Nearest_Tick
        Round_Down_To_Nearest_Tick
    End Enum

End Class
