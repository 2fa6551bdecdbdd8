' Holds the settings for a staged profit-lock stop: per-stage items kept in Wrenchs, plus settings
' shared by all stages, all edited through a data form. The form edits one stage at a time. Stage
' picks a key, and every stage-level property reads and writes through Item on that key's entry,
' creating it on first touch, so Stage must be set before a stage's fields are edited. Save and
' Load round-trip the items as children of an "Items" element, and Version drives a one-time
' conversion of older data. GetActiveStageOrFirstEnabedlStage picks the stage whose range holds a
' quote's price, and GetDataFormDisplayRules tells the form which fields to show or hide when a
' trigger property changes.
Imports System.ComponentModel.DataAnnotations
Imports System.Xml.Linq
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Data.HistQuoteDataBaseRequest
Imports garleDor.Enums
Imports garleDor.Interfaces
Imports garleDor.Rules

''' <summary>
''' Settings shared by all stages live directly on this object, while every property in the Stage
''' Item region is stored per stage in Wrenchs.
''' </summary>
<Serializable> _
Public NotInheritable Class ProfitWrenchInput
    Inherits TriggerInput
    Implements IGenerateDataFormDisplayRules
    Implements IHistoricalDataWindowSelection

    Public Enum EnumStagePriority
        Last_Stage
        First_Stage
    End Enum

    ''' <summary>
    ''' Only the portfolio value type gets a default here; every stage-level value starts as
    ''' whatever a new ProfitWrenchStageItem holds when Item first creates it.
    ''' </summary>
    Sub New()
        Portfolio_Value_Type = AddInOrderApplication.EnumOrderDatPointType.Executed_Average_Price
    End Sub

    Public Enum EnumAssetTarget
        Current_Order_Leg
        Portfolio

        ''' <summary>
        ''' Given an explicit value of 800, so it stays apart from the implicit 0 and 1 of the two
        ''' members above; GetDataFormDisplayRules treats it like Current_Order_Leg.
        ''' </summary>
        Avg_Price_Paid_Position_Per_Associated_Symbol = 800
    End Enum

    ''' <summary>
    ''' Save writes this as 1, and Load checks it against 0 to decide whether loaded items need
    ''' their operator types converted.
    ''' </summary>
    <HideFormMember> _
    Public Property Version As Integer


    ''' <summary>
    ''' Keyed by the stage enum's integer value. Save rewrites each item's Stage to its key and Load
    ''' keys each item by its saved Stage, so key and Stage agree after a round trip.
    ''' </summary>
    Public Wrenchs As New Dictionary(Of Integer, ProfitWrenchStageItem)

    <Display(Description:="Resets profit wrench after conditions are true.")> _
    Public Property Use_Auto_Reset As Boolean

    <Display(Description:="Determines the order of stage precedence. It is suggested you use the 'Last' setting and stage your stops in order by improving price levels.")> _
    Friend Property Stage_Priority As EnumStagePriority

    <Display(Description:="Determines what type of asset to manage. Profit wrench can manage a single order leg or an entire portfolio asset value.")> _
    <FormDisplayTrigger()> _
    Public Property Asset_Target As EnumAssetTarget

    <Display(Description:="Specifies the portfolio value to monitor.")> _
    Public Property Portfolio_Value_Type As AddInOrderApplication.EnumOrderDatPointType

#Region "Stage Item"
    ''' <summary>
    ''' Entry for the stage currently chosen through Stage; every proxy property in this region goes
    ''' through here.
    ''' </summary>
    Private ReadOnly Property Item As ProfitWrenchStageItem
        Get
            Return Item(_Stage)
        End Get
    End Property

    ''' <summary>
    ''' Creates and stores an empty item the first time a stage is read, so this getter never
    ''' returns Nothing. Merely showing a stage in the form adds it to Wrenchs, and Save will then
    ''' write it even if nothing was edited.
    ''' </summary>
    Private ReadOnly Property Item(e As ProfitWrenchStageItem.EnumStages) As ProfitWrenchStageItem
        Get
            If Wrenchs.ContainsKey(e) = False Then
                Wrenchs.Add(e, New ProfitWrenchStageItem)
            End If
            Return Wrenchs(e)
        End Get
    End Property

    <Display(Description:="Enables / disables the stop item for a certain stage. This setting has no affect on another stage item.")> _
    Public Property Enabled As Boolean
        Get
            ' Affects only the current Stage's entry; IsValid and the stage lookups below decide
            ' everything from this flag.
            Return Item.Enabled
        End Get
        Set(value As Boolean)
            Item.Enabled = value
            NotifyChange(NameOf(Enabled))
        End Set
    End Property

    <Display(Description:="The order at which a stop is activated.")> _
    Public Property Stage As ProfitWrenchStageItem.EnumStages
        Get
            Return _Stage
        End Get
        Set(value As ProfitWrenchStageItem.EnumStages)
            ' The backing field must change before Item is used, so the Stage written here and all
            ' later reads hit the newly selected entry.
            _Stage = value
            Item.Stage = value
            ' Every per-stage property now reads from a different item, so each is announced again
            ' to make the form refresh; a new property added to this region needs a line here too.
            NotifyChange(NameOf(Stage))
            NotifyChange(NameOf(Stage_Behavior))
            NotifyChange(NameOf(Trail_Amount))
            NotifyChange(NameOf(Scale_Amount))
            NotifyChange(NameOf(Snap_To_Offset))
            NotifyChange(NameOf(Enabled))
            NotifyChange(NameOf(Trigger_Price))
            NotifyChange(NameOf(Stage_Starting_Range_Offset))
            NotifyChange(NameOf(Stage_Ending_Range_Offset))
            NotifyChange(NameOf(Range_Type))
            NotifyChange(NameOf(Bar_Interval))
            NotifyChange(NameOf(Bar_Time_Span))
            NotifyChange(NameOf(Offset_Unit))
            NotifyChange(NameOf(Offset_Value))

            NotifyChange(NameOf(Candle_Index))
            NotifyChange(NameOf(Candle_Price_Source))
            NotifyChange(NameOf(Range_Unit))
            NotifyChange(NameOf(ATR_Source_Type))
            NotifyChange(NameOf(ATR_Average_Type))
            NotifyChange(NameOf(ATR_Factor))
            NotifyChange(NameOf(ATR_Minimum))
            NotifyChange(NameOf(ATR_Maximum))
            NotifyChange(NameOf(Selection_Window_Size))
            NotifyChange(NameOf(Selection_Shift))
            NotifyChange(NameOf(ATR_Interval))
            NotifyChange(NameOf(ATR_Time_Span))

        End Set
    End Property
    ''' <summary>
    ''' Chooses which Wrenchs entry the proxy properties use; until Stage is set it holds the enum's
    ''' default value.
    ''' </summary>
    Private _Stage As ProfitWrenchStageItem.EnumStages

    <Display(Description:="Specifies what type of price will trigger the stop.")> _
    <FormSeparator("Trigger")> _
    Public Property Trigger_Price As CommonShared.EnumQuotePriceType
        Get
            Return Item.Trigger_Price
        End Get
        Set(value As CommonShared.EnumQuotePriceType)
            Item.Trigger_Price = value
            NotifyChange(NameOf(Trigger_Price))
        End Set
    End Property

    <Display(Description:="Defines range boundary.")> _
    <FormDisplayTrigger()> _
    Public Property Range_Type As CommonShared.EnumOperatorTypes
        Get
            Return Item.Range_Type
        End Get
        Set(value As CommonShared.EnumOperatorTypes)
            Item.Range_Type = value
            NotifyChange(NameOf(Range_Type))
        End Set
    End Property

    <Display(Description:="Range units.")> _
    Public Property Range_Unit As EnumAmountUnit
        Get
            Return Item.Range_Unit
        End Get
        Set(value As EnumAmountUnit)
            Item.Range_Unit = value
            NotifyChange(NameOf(Range_Unit))
        End Set
    End Property

    <Display(Name:="Upper Price Range", Description:="Specifies the stage's upper price point relative to the executed price. For example if you wanted the stop's stage to end .25 above the executed price the proper setting would be '.25' .")> _
    Public Property Stage_Ending_Range_Offset As Decimal
        Get
            Return Item.Stage_Ending_Range_Offset
        End Get
        Set(value As Decimal)
            Item.Stage_Ending_Range_Offset = value
            NotifyChange(NameOf(Stage_Ending_Range_Offset))
        End Set
    End Property

    <Display(Name:="Lower Price Range", Description:="Specifies the stage's lower price point relative to the executed price. For example if you wanted the stop stage to start .25 below the executed price the proper setting would be '-.25' .")> _
    Public Property Stage_Starting_Range_Offset As Decimal
        Get
            Return Item.Stage_Starting_Range_Offset
        End Get
        Set(value As Decimal)
            Item.Stage_Starting_Range_Offset = value
            NotifyChange(NameOf(Stage_Starting_Range_Offset))
        End Set
    End Property

    <FormSeparator("Behavior")> _
    <Display(Description:="Specifies how the profit lock while the stage is active.")> _
    <FormDisplayTrigger()> _
    Public Property Stage_Behavior As ProfitWrenchStageItem.EnumStageBehavior
        Get
            Return Item.Stage_Behavior
        End Get
        Set(value As ProfitWrenchStageItem.EnumStageBehavior)
            Item.Stage_Behavior = value
            NotifyChange(NameOf(Stage_Behavior))
        End Set
    End Property

    <Display(Description:="The amount to trail by.")> _
    Public Property Trail_Amount As Decimal
        Get
            Return Item.Factor
        End Get
        Set(value As Decimal)
            ' Trail_Amount, Scale_Amount and ATR_Factor all share Item.Factor, so a stage holds
            ' one factor whichever behavior is chosen; trail and scale store its absolute value,
            ' e.g. -0.5 is kept as 0.5.
            Item.Factor = Math.Abs(value)
            NotifyChange(NameOf(Trail_Amount))
        End Set
    End Property

    <Display(Description:="The amount to scale by.")> _
    Public Property Scale_Amount As Decimal
        Get
            Return Item.Factor
        End Get
        Set(value As Decimal)
            Item.Factor = Math.Abs(value)
            NotifyChange(NameOf(Scale_Amount))
        End Set
    End Property

    <Display(Description:="The offset price to snap to once ending price is breached.")> _
    Public Property Snap_To_Offset As Decimal
        Get
            Return Item.Snap_To_Offset
        End Get
        Set(value As Decimal)
            Item.Snap_To_Offset = value
            NotifyChange(NameOf(Snap_To_Offset))
        End Set
    End Property

    ' =======================================ATR

    <Display(Description:="Determines how the ATR is calculated.")> _
    Public Property ATR_Source_Type As HistoricalDataPoint.EnumTrueRangeType
        Get
            Return Item.ATR_Source_Type
        End Get
        Set(value As HistoricalDataPoint.EnumTrueRangeType)
            Item.ATR_Source_Type = value
            NotifyChange(NameOf(ATR_Source_Type))
        End Set
    End Property

    <Display(Description:="Specifies the method used to calculate the value.")> _
    Public Property ATR_Average_Type As EnumMathAverageType
        Get
            Return Item.ATR_Average_Type
        End Get
        Set(value As EnumMathAverageType)
            Item.ATR_Average_Type = value
            NotifyChange(NameOf(ATR_Average_Type))
        End Set
    End Property

    <Display(Description:="The amount to factor the ATR by. A value of .92 means 92% of the calculated ATR.")> _
    Public Property ATR_Factor As Decimal
        Get
            Return Item.Factor
        End Get
        Set(value As Decimal)
            ' Unlike the trail and scale setters, the sign is kept, and since the field is shared,
            ' 0.92 set here also reads back as 0.92 through Trail_Amount.
            Item.Factor = value
            NotifyChange(NameOf(ATR_Factor))
        End Set
    End Property

    <Display(Description:="Constrains calculated ATR to a minimum value. Zero's are ignored")> _
    Public Property ATR_Minimum As Decimal
        Get
            Return Item.ATR_Minimum
        End Get
        Set(value As Decimal)
            Item.ATR_Minimum = value
            NotifyChange(NameOf(ATR_Minimum))
        End Set
    End Property


    <Display(Description:="Constrains calculated ATR to a maximum value. Zero's are ignored.")> _
    Public Property ATR_Maximum As Decimal
        Get
            Return Item.ATR_Maximum
        End Get
        Set(value As Decimal)
            Item.ATR_Maximum = value
            NotifyChange(NameOf(ATR_Maximum))
        End Set
    End Property

    <Display(Description:="Number of candles to select.")> _
    Public Property Selection_Window_Size As Int32 Implements IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return Item.Selection_Window_Size
        End Get
        Set(value As Int32)
            Item.Selection_Window_Size = value
            NotifyChange(NameOf(Selection_Window_Size))
        End Set
    End Property

    Public Property Selection_Shift As Int32 Implements IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return Item.Selection_Shift
        End Get
        Set(value As Int32)
            Item.Selection_Shift = value
            NotifyChange(NameOf(Selection_Shift))
        End Set
    End Property

    <Display(Description:="Specifies offset value.")> _
    Public Property Candle_Price_Source As HistoricalDataPoint.EnumPricePointType
        Get
            Return Item.Candle_Price_Source
        End Get
        Set(value As HistoricalDataPoint.EnumPricePointType)
            Item.Candle_Price_Source = value
            NotifyChange(NameOf(Candle_Price_Source))
        End Set
    End Property

    <Display(Description:="Used to select the candle. 0 denotes current candle. 1 denotes the previous candle.")> _
    Public Property Candle_Index As Integer
        Get
            Return Item.Candle_Index
        End Get
        Set(value As Integer)
            Item.Candle_Index = value
            NotifyChange(NameOf(Candle_Index))
        End Set
    End Property

    <Display(Description:="Specifies offset unit.")> _
    Public Property Offset_Unit As EnumAmountUnitAdvanced
        Get
            Return Item.Offset_Unit
        End Get
        Set(value As EnumAmountUnitAdvanced)
            Item.Offset_Unit = value
            NotifyChange(NameOf(Offset_Unit))
        End Set
    End Property

    <Display(Description:="Specifies offset value.")> _
    Public Property Offset_Value As Single
        Get
            Return Item.Offset_Value
        End Get
        Set(value As Single)
            Item.Offset_Value = value
            NotifyChange(NameOf(Offset_Value))
        End Set
    End Property

    <Display(Name:="Interval")> _
    Public Property Bar_Interval As EnumBarInterval
        Get
            Return Item.Interval
        End Get
        Set(value As EnumBarInterval)
            ' Bar_Interval and ATR_Interval store into the same Item.Interval, as do Bar_Time_Span
            ' and ATR_Time_Span; setting one notifies only its own name, though the other now
            ' reads the new value.
            Item.Interval = value
            NotifyChange(NameOf(Bar_Interval))
        End Set
    End Property

    <Display(Name:="Time_Span")> _
    Public Property Bar_Time_Span As EnumBarTimeSpan
        Get
            Return Item.Time_Span
        End Get
        Set(value As EnumBarTimeSpan)
            Item.Time_Span = value
            NotifyChange(NameOf(Bar_Time_Span))
        End Set
    End Property


    Public Property ATR_Interval As EnumBarInterval
        Get
            Return Item.Interval
        End Get
        Set(value As EnumBarInterval)
            Item.Interval = value
            NotifyChange(NameOf(ATR_Interval))
        End Set
    End Property


    Public Property ATR_Time_Span As EnumBarTimeSpan
        Get
            Return Item.Time_Span
        End Get
        Set(value As EnumBarTimeSpan)
            Item.Time_Span = value
            NotifyChange(NameOf(ATR_Time_Span))
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Class-level interval and time span that override TriggerInput members; they are kept apart
    ''' from every stage's Interval and Time_Span and hidden from the form.
    ''' </summary>
    <HideFormMember> _
    Public Overrides Property Interval As EnumBarInterval
        Get
            Return _Interval
        End Get
        Set(value As EnumBarInterval)
            _Interval = value
        End Set
    End Property
    Private _Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval

    <HideFormMember> _
    Public Overrides Property Time_Span As EnumBarTimeSpan
        Get
            Return _Time_Span
        End Get
        Set(value As EnumBarTimeSpan)
            _Time_Span = value
        End Set
    End Property
    Private _Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan


    Public Overrides Function Save() As XElement
        ' Set before MyBase.Save runs so the value is already 1 during the base save; Load
        ' converts only when Version is 0.
        Version = 1
        Dim x As XElement = MyBase.Save()


        Dim itemsElement As XElement = Abstracts.SuperSubBaseAbstract.CreateNewByName("Items")
        ' ToList takes the entries before the lambda writes into each item. Forcing each item's
        ' Stage to its key matters because Load uses the saved Stage as the dictionary key.
        Wrenchs.ToList.ForEach(Sub(c)
                                   c.Value.Stage = c.Key
                                   itemsElement.Add(c.Value.Save)
                               End Sub)
        x.Add(itemsElement)
        Return x
    End Function

    ''' <summary>
    ''' Replaces every stage item with those under the Items element; stages missing from the
    ''' element are gone afterwards.
    ''' </summary>
    Public Overrides Sub Load(e As XElement)
        MyBase.Load(e)


        Wrenchs.Clear()

        Dim sp As ProfitWrenchStageItem
        ' Any exception ends the loop silently, such as Wrenchs.Add meeting a second item with the
        ' same Stage or a child that fails to build. Items read before it stay, the rest are
        ' dropped, and the conversion below still runs.
        Try
            If Not e.Element("Items") Is Nothing Then
                For Each u In e.Element("Items").Elements
                    sp = New ProfitWrenchStageItem(u)
                    Wrenchs.Add(sp.Stage, sp)
                Next
            End If
        Catch ex As Exception

        End Try


        ' Compatibility
        If Version = 0 Then

            ' When Version is still 0 after the base load, each loaded item converts its operator
            ' types once, then Version becomes 1 so the next Save marks the data as current.
            For Each u In Wrenchs
                u.Value.ConvertOldOperatorTypes()

            Next

            Version = 1
        End If

    End Sub

    ''' <summary>
    ''' Only checks that at least one stage is enabled. An empty Wrenchs, or one whose items are all
    ''' disabled, fails with a single error; offsets and factors are not checked here.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean

        Errors.Clear()

        If Wrenchs.Any(Function(c) c.Value.Enabled) = False Then
            Errors.Add("Please add items. Must contain at least one 'enabled' item")
        End If


        Return Not Errors.HasErrors
    End Function


    ''' <summary>
    ''' Matches on each item's Stage rather than the key. With no match FirstOrDefault yields an
    ''' empty pair whose Value is Nothing, and unlike Item it never adds an entry.
    ''' </summary>
    Friend Function GetStage(s As ProfitWrenchStageItem.EnumStages) As ProfitWrenchStageItem
        Return Wrenchs.Where(Function(x) x.Value.Stage = s).FirstOrDefault.Value
    End Function

    ''' <summary>
    ''' Never returns Nothing. With no items, no enabled items, or an exception while testing
    ''' prices, it returns a new item with Enabled False, so callers test Enabled instead.
    ''' </summary>
    Friend Function GetActiveStageOrFirstEnabedlStage(q As Quote, EntryExecutedPrice As Decimal) As ProfitWrenchStageItem
        Dim pw As ProfitWrenchStageItem = Nothing

        ' Handles the empty case early; the fallback at the end would produce the same disabled
        ' item.
        If Wrenchs.Count = 0 Then
            pw = New ProfitWrenchStageItem
            pw.Enabled = False
            Return pw
        End If

        Try

            ' Among enabled items whose ContainsPrice accepts the quote against the entry price,
            ' the last in Wrenchs enumeration order wins. E.g. if stage 1 was added before stage 2
            ' and both hold the price, stage 2's item is returned.
            If Wrenchs.Any(Function(x) x.Value.Enabled AndAlso x.Value.ContainsPrice(q, EntryExecutedPrice)) Then
                pw = Wrenchs.LastOrDefault(Function(x) x.Value.Enabled AndAlso x.Value.ContainsPrice(q, EntryExecutedPrice)).Value
            Else
                ' When no enabled stage holds the price, falls back to the last enabled item in
                ' the same order; with none enabled the Value is Nothing, handled below.
                pw = Wrenchs.LastOrDefault(Function(x) x.Value.Enabled).Value
            End If
        Catch
        End Try


        If pw Is Nothing Then
            pw = New ProfitWrenchStageItem
            pw.Enabled = False
            Return pw
        Else
            Return pw
        End If
    End Function

    ''' <summary>
    ''' Called with the name of the property that changed, one of those marked FormDisplayTrigger.
    ''' Names in tps end up in ShowProperties and names in df_hide in HideProperties. df_show holds
    ''' candle fields, and whether they are shown is settled after the main Select from the current
    ''' Stage_Behavior.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim d As New DataFormDisplayRule
        Dim tps As New List(Of String) ' show
        Dim df_hide As New List(Of String)
        Dim df_show As New List(Of String)

        Select Case PropertyName
            Case NameOf(Asset_Target)

                ' Trigger_Price applies to a single leg or a per-symbol average price; only the
                ' Portfolio target uses Portfolio_Value_Type.
                Select Case Asset_Target
                    Case EnumAssetTarget.Current_Order_Leg, EnumAssetTarget.Avg_Price_Paid_Position_Per_Associated_Symbol
                        tps.AddRange({NameOf(Trigger_Price)})
                        df_hide.AddRange({NameOf(Portfolio_Value_Type)})
                    Case Else
                        df_hide.AddRange({NameOf(Trigger_Price)})
                        tps.AddRange({NameOf(Portfolio_Value_Type)})
                End Select


            Case NameOf(Stage_Behavior)

                ' Every ATR field is hidden first, then the behavior below shows the one amount
                ' field it uses and hides the other two.
                df_hide.AddRange({NameOf(ATR_Average_Type), NameOf(ATR_Source_Type)})

                ' selection
                df_hide.AddRange({NameOf(Selection_Shift), NameOf(Selection_Window_Size)})


                ' interval, time-span
                df_hide.AddRange({NameOf(ATR_Interval), NameOf(ATR_Time_Span)})
                df_hide.AddRange({NameOf(ATR_Maximum), NameOf(ATR_Minimum)})
                df_hide.AddRange({NameOf(ATR_Factor)})

                ' for candle selection
                df_show.AddRange({NameOf(Candle_Index), NameOf(Candle_Price_Source), NameOf(Offset_Unit), NameOf(Offset_Value), NameOf(Bar_Interval), NameOf(Bar_Time_Span)})

                ' Example: Trail_By_Percentage_Amount shows only Trail_Amount, while
                ' Snap_To_Offset, Scale_Amount, all ATR fields and, further down, the six candle
                ' fields are hidden.
                Select Case Stage_Behavior
                    Case ProfitWrenchStageItem.EnumStageBehavior.Trail_By_Scale
                        df_hide.AddRange({NameOf(Snap_To_Offset)})
                        df_hide.AddRange({NameOf(Trail_Amount)})
                        tps.AddRange({NameOf(Scale_Amount)})
                    Case ProfitWrenchStageItem.EnumStageBehavior.Trail_By_Dollar_Amount, ProfitWrenchStageItem.EnumStageBehavior.Trail_By_Percentage_Amount
                        df_hide.AddRange({NameOf(Snap_To_Offset)})
                        tps.AddRange({NameOf(Trail_Amount)})
                        df_hide.AddRange({NameOf(Scale_Amount)})

                    Case ProfitWrenchStageItem.EnumStageBehavior.Snap_To_Price_Or_Value, ProfitWrenchStageItem.EnumStageBehavior.Snap_To_Price_or_Value_By_Percentage
                        tps.AddRange({NameOf(Snap_To_Offset)})
                        df_hide.AddRange({NameOf(Trail_Amount)})
                        df_hide.AddRange({NameOf(Scale_Amount)})
                    Case ProfitWrenchStageItem.EnumStageBehavior.Snap_By_ATR_Factor
                        ' Clears both lists so the ATR hides added above are dropped, then hides
                        ' the three amount fields and shows the ATR fields. ATR_Interval and
                        ' ATR_Time_Span share storage with the Bar fields, which are also shown
                        ' later through df_show.
                        df_hide.Clear()
                        tps.Clear()

                        df_hide.AddRange({NameOf(Snap_To_Offset)})

                        df_hide.AddRange({NameOf(Trail_Amount)})
                        df_hide.AddRange({NameOf(Scale_Amount)})

                        ' show atr stuff
                        tps.AddRange({NameOf(ATR_Maximum), NameOf(ATR_Minimum)})
                        tps.AddRange({NameOf(ATR_Average_Type), NameOf(ATR_Source_Type)})
                        tps.AddRange({NameOf(Selection_Shift), NameOf(Selection_Window_Size)})
                        tps.AddRange({NameOf(ATR_Interval), NameOf(ATR_Time_Span)})
                        tps.AddRange({NameOf(ATR_Factor)})


                    Case Else
                        df_hide.AddRange({NameOf(Snap_To_Offset)})
                        df_hide.AddRange({NameOf(Trail_Amount)})
                        df_hide.AddRange({NameOf(Scale_Amount)})

                End Select

            Case NameOf(Range_Type)
                Select Case Stage_Behavior

                    ' For the snap behaviors both range offsets are shown; they go into
                    ' ShowProperties here and again at the end through tps.
                    Case ProfitWrenchStageItem.EnumStageBehavior.Snap_To_Price_Or_Value, ProfitWrenchStageItem.EnumStageBehavior.Snap_To_Price_or_Value_By_Percentage
                        tps.AddRange({NameOf(Stage_Ending_Range_Offset), NameOf(Stage_Starting_Range_Offset)})
                        d.ShowProperties.AddRange(tps)

                    Case Else
                        df_hide.Add(NameOf(Stage_Starting_Range_Offset))
                        ' For other behaviors the lower offset is shown only when
                        ' RequiresSecondValue says Range_Type needs a second bound, and hidden
                        ' otherwise; the upper offset is left as it is.
                        If CommonShared.RequiresSecondValue(Range_Type) = True Then d.ShowProperties.AddRange(df_hide) Else d.HideProperties.AddRange(df_hide)

                End Select

        End Select

        ' Candle mode
        Select Case Stage_Behavior
            ' Runs for every property name, but df_show is filled only in the Stage_Behavior case,
            ' so for other names nothing moves. The two candle-based behaviors show the candle
            ' fields, and every other behavior hides them.
            Case ProfitWrenchStageItem.EnumStageBehavior.Snap_By_ATR_Factor, ProfitWrenchStageItem.EnumStageBehavior.Snap_To_CandleStick_Metric
                tps.AddRange(df_show)

            Case Else
                df_hide.AddRange(df_show)
        End Select

        ' Empty lists are skipped, so a property name with no rule returns an empty
        ' DataFormDisplayRule.
        If tps.Count > 0 Then d.ShowProperties.AddRange(tps)
        If df_hide.Count > 0 Then d.HideProperties.AddRange(df_hide)


        Return d
    End Function

    ''' <summary>
    ''' Returns the Stage of the first enabled item in Wrenchs order. With none enabled, or no items
    ''' at all, it returns Stage_1 even when Wrenchs has no such entry.
    ''' </summary>
    Public Function GetFirstEnabledStage() As ProfitWrenchStageItem.EnumStages
        Return If(Wrenchs.Any(Function(s) s.Value.Enabled), Wrenchs.First(Function(s) s.Value.Enabled).Value.Stage, ProfitWrenchStageItem.EnumStages.Stage_1)

    End Function

    ''' <summary>
    ''' Same lookup as GetStage but public: searches by each item's Stage, returns Nothing when none
    ''' matches, and adds nothing to Wrenchs.
    ''' </summary>
    Public Function GetWrechByStage(e As ProfitWrenchStageItem.EnumStages) As ProfitWrenchStageItem
        Return Wrenchs.Where(Function(s) s.Value.Stage = e).FirstOrDefault.Value
    End Function


End Class
