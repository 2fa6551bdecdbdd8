' Data types for a backtest's results and their display. BackTestRun describes one run of one
' strategy on one day: it tracks price extremes once an order has executed, counts wins and losses
' as market value moves, and classifies the day as up, down or flat. It also derives colors, sort
' keys and image paths from those values. BackTestOrderList wraps an executed order with backtest
' GUIDs, the day's high and low and draw figures, and turns them into profit and money values.
' BackTestRunSummary and BackTestBrokerCost only hold values that other code fills.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Windows.Media
Imports garleDor.Tools
Imports garleDor.Data

Namespace Abstracts
''' <summary>
''' Provides a summary to the items within the run for
''' quick display at the run selection screen
''' </summary>
<Serializable(), Bindable(True)>
Public NotInheritable Class BackTestRun : Inherits BaseAbstract
#Region " Members "
   ''' <summary>
   ''' LastEntryPriceMarketValue is the baseline CalcProfitLoss compares against, and
   ''' TotalOrdersExecuted gates InsertHighLowPrices.
   ''' </summary>
   Friend LastEntryPrice As Decimal
   Friend LastEntryPriceMarketValue As Decimal
   Friend TotalOrdersExecuted As Integer
#End Region
#Region " Enumerations "
   ''' <summary>
   ''' Numeric values matter: CloseStyleSort prefixes them, so runs order as up (0), down (2), then
   ''' flat (4), and CloseStyle puts them in image names.
   ''' </summary>
   Public Enum EnumClosedStyle
      Up_Day
      Flat = 4
      Down_Day = 2
   End Enum
#End Region

#Region " Constructors "
   Public Sub New()
      RunStarted = Now
      RunEnded = Now
      HighestPrice = 0
      ' A low that starts far above any expected price, so the first quote's Math.Min replaces it,
      ' just as 0 does for the high.
      LowestPrice = 10000000
      ClosedDay = EnumClosedStyle.Up_Day
      TotalRunTimeInSecs = 0
   End Sub
   Public Sub New(ByVal r As DataRow)
      RunStarted = Now
      RunEnded = Now
      HighestPrice = 0
      LowestPrice = 10000000
      ClosedDay = EnumClosedStyle.Up_Day
      TotalRunTimeInSecs = 0
      ' Defaults are set before ReadFrom, so the row's values are applied over them.
      ReadFrom(r)
   End Sub

#End Region

#Region " Properties "
   Public Property CompletelyExecuted As Integer
   Public Property OrdersAssociated As Integer
   <garleDor.Attributes.SQLDataTypeDescriptionAttribute(IsNullAble:=False, Size:="36", DataType:=SqlDbType.NVarChar),
   Bindable(False),
   garleDor.Attributes.ShowDatabaseField()>
   Public Property BackTestGUID As String
   Public Property StartTimeOfDay As DateTime
   Public Property EndTimeOfDay As DateTime
   Public Property RunStarted As DateTime
   Public Property RunEnded As DateTime
   Public Property HighestPrice As Double
   Public Property LowestPrice As Double
   Public Sub ResetHighLowPrices()
      HighestPrice = 0
      LowestPrice = 10000000
   End Sub
   Public Sub InsertHighLowPrices(ByVal q As Quote)
      ' Quotes before the first executed order are ignored, so a run with no orders keeps 0 and
      ' 10000000.
      If TotalOrdersExecuted > 0 Then
         LowestPrice = Math.Min(LowestPrice, CDbl(q.lastTrade))
         HighestPrice = Math.Max(HighestPrice, CDbl(q.lastTrade))
      End If
   End Sub
   <garleDor.Attributes.SQLDataTypeDescriptionAttribute(DataType:=SqlDbType.NText),
      Bindable(False)>
   Public Property LoopState As String
   <garleDor.Attributes.SQLDataTypeDescriptionAttribute(DataType:=SqlDbType.Money)>
   Public Property Profit As Decimal
   <garleDor.Attributes.SQLDataTypeDescriptionAttribute(DataType:=SqlDbType.Int)>
   Public Property Wins As Decimal
   <garleDor.Attributes.SQLDataTypeDescriptionAttribute(DataType:=SqlDbType.Int)>
   Public Property Losses As Decimal
   <garleDor.Attributes.SQLDataTypeDescriptionAttribute(DataType:=SqlDbType.Bit)>
   Public Property OrderImbalance As Boolean
   <garleDor.Attributes.SQLDataTypeDescriptionAttribute(DataType:=SqlDbType.Int)>
   Public Property ClosedDay As EnumClosedStyle
   Public Property StrategyIndex As Integer

   <garleDor.Attributes.HideFormMember()>
   Public Property TotalRunTimeInSecs As Long
#End Region

   Public Function GetBasicColor() As Color
      ' Profit sign picks the change state, and that picks the color.
      Return GetBasicColor(GetChangeState)
   End Function

   Public Function GetChangeState() As Quote.EnumChangeState
      ' Profit 0 is Unchanged, 12.5 is Increasing, and -3 is Decreasing.
      Return If(Me.Profit = 0D, Quote.EnumChangeState.Unchanged, If(Me.Profit > 0D, Quote.EnumChangeState.Increasing, Quote.EnumChangeState.Decreasing))
   End Function
   Public Function GetBasicColor(ByVal e As Quote.EnumChangeState) As Color
      Select Case e
         Case Quote.EnumChangeState.Unchanged : Return Colors.Black
         Case Quote.EnumChangeState.Increasing : Return Colors.Green
         ' Decreasing and any other state fall through to red.
         Case Else : Return Colors.Red
      End Select
   End Function
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property ChangeColor As SolidColorBrush
      Get
         Return New SolidColorBrush(ToolSet.GetFadedColor(GetBasicColor, 50))
      End Get
   End Property
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property Day() As String
      Get
         Return Me.StartTimeOfDay.ToString("dddd")
      End Get
   End Property
   <Display(AutoGenerateField:=False),
      garleDor.Attributes.HideDatabaseField,
      Bindable(True)>
   Public ReadOnly Property CloseStyleSort() As String
      Get
         ' Sort key of close style, then start ticks as text: a down day gives "2.<ticks>", so
         ' grouping by style comes first.
         Return CStr(ClosedDay) & "." & StartTimeOfDay.Ticks
      End Get
   End Property
   <Display(AutoGenerateField:=False),
   garleDor.Attributes.HideDatabaseField,
   Bindable(True)>
   Public ReadOnly Property GroupRunIndexSort As String
      Get
         ' Padding to ten digits makes text order match numeric order: strategy 3 becomes
         ' "0000000003" and sorts before strategy 12.
         Return StrategyIndex.ToString.PadLeft(10, "0"c) & "." & StartTimeOfDay.Ticks
      End Get
   End Property
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property ProfitTick() As String
      Get
         ' Uses the state's name, giving for example Arrow_Increasing_16.png.
         Return String.Format("pack://application:,,,/Resources/Graphics/Arrow_{0}_16.png", GetChangeState)
      End Get
   End Property
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property CloseStyle() As String
      Get
         ' Uses the numeric value, so a down day gives CloseStyle_2_16.png.
         Return String.Format("pack://application:,,,/Resources/Graphics/CloseStyle_{0}_16.png", CInt(ClosedDay))
      End Get
   End Property
   Public Sub SetCloseStyle(ByVal h As HistoricalDataPointChain)
      ' Compares the whole chain collapsed to one point: open 10 and close 10.5 mark an up day;
      ' equal open and close mark it flat.
      With h.CompressToSingleDataPoint
         If .Open < .Close Then
            Me.ClosedDay = BackTestRun.EnumClosedStyle.Up_Day
         ElseIf .Open > .Close Then
            Me.ClosedDay = BackTestRun.EnumClosedStyle.Down_Day
         ElseIf .Open = .Close Then
            Me.ClosedDay = BackTestRun.EnumClosedStyle.Flat
         End If
      End With
   End Sub
   Public Sub StampEnd()
      RunEnded = Now
      ' CLng rounds rather than truncates, so 12.6 seconds is stored as 13.
      TotalRunTimeInSecs = CLng(RunEnded.Subtract(RunStarted).TotalSeconds)
   End Sub
   Public Sub StampStart()
      RunStarted = Now
   End Sub
   ''' <summary>The run's name in the runs grid: its day and the strategy (optimisation experiment) it ran.</summary>
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property Title As String
      Get
         Return String.Format("{0:ddd MMM d, yyyy} - Strategy {1}", StartTimeOfDay, StrategyIndex)
      End Get
   End Property

   Friend Sub CalcProfitLoss(ByVal o As IntradayDetails)

      ' An unchanged value is ignored; otherwise the outcome is counted and the baseline moves.
      ' From 0, a value of 50 is a win with Profit 50, and a later 20 is a loss with Profit 20.
      If o.IntradayMarketValue = LastEntryPriceMarketValue Then
         Exit Sub
      ElseIf o.IntradayMarketValue > LastEntryPriceMarketValue Then
         Wins += 1
      Else
         Losses += 1
      End If
      Profit = o.IntradayMarketValue
      LastEntryPriceMarketValue = o.IntradayMarketValue
   End Sub
End Class
<Serializable(), Bindable(True), garleDor.Attributes.HideAllDatabaseFields()>
Public NotInheritable Class BackTestOrderList : Inherits OrderList
#Region " Constructors "
   Public Sub New(ByVal o As OrderList)
      ' Order data is copied first, then the entering flag is stored as a property so that it can
      ' be saved.
      CopyFrom(o)
      EnteringTrade = o.IsEnteringTrade
   End Sub
   Public Sub New()
   End Sub
   Public Sub New(ByVal r As DataRow)
      ReadFrom(r)
   End Sub

#End Region

#Region " Properties "
   <garleDor.Attributes.SQLDataTypeDescriptionAttribute(IsNullAble:=False, Size:="36", DataType:=SqlDbType.NVarChar), Bindable(False),
     garleDor.Attributes.ShowDatabaseField()>
   Public Property BackTestGUID As String
   <garleDor.Attributes.SQLDataTypeDescriptionAttribute(IsNullAble:=False, Size:="36", DataType:=SqlDbType.NVarChar), Bindable(False),
     garleDor.Attributes.ShowDatabaseField()>
   Public Property BackTestRunGUID As String
   <garleDor.Attributes.SQLDataTypeDescriptionAttribute(IsNullAble:=False, Size:="36", DataType:=SqlDbType.NVarChar), Bindable(False),
     garleDor.Attributes.ShowDatabaseField()>
   Public Property OrderGroupGUID() As String
      Get
         ' Has no storage of its own: it reads and writes the inherited BatchID.
         Return BatchID
      End Get
      Set(ByVal value As String)
         BatchID = value
      End Set
   End Property
   <Bindable(False),
   garleDor.Attributes.ShowDatabaseField()>
   Public Property HighestPrice As Double
   <Bindable(False),
   garleDor.Attributes.ShowDatabaseField()>
   Public Property LowestPrice As Double
   <Bindable(False),
   garleDor.Attributes.ShowDatabaseField()>
   Public Property DrawDown As Double
   <Bindable(False),
   garleDor.Attributes.ShowDatabaseField()>
   Public Property DrawUp As Double

   <garleDor.Attributes.ShowDatabaseField()>
   Public Property EnteringTrade As Boolean
   Public Function GetBasicEnterExitColor() As Color
      If IsEnteringTrade() Then
         Return Colors.BlueViolet
      Else
         Return Colors.DarkOrange
      End If
   End Function
   Public Function GetLegTypeColor() As Color
      ' Leg types other than limit, stop trigger and target show gray.
      Select Case Me.OrderPointType
         Case OrderBase.EnumOrderPointType.Limit : Return Colors.Blue
         Case OrderBase.EnumOrderPointType.Stop_Trigger : Return Colors.Red
         Case OrderBase.EnumOrderPointType.Target : Return Colors.Green
         Case Else : Return Colors.Gray
      End Select
   End Function
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property OrderActionDescription As String
      Get
         Return orderAction.ToString.Replace("_", " ")
      End Get
   End Property
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property PriceTypeAbbreviated As String
      Get
         Select Case Me.priceType
            Case EnumPriceType.Market : Return "MKT"
            Case EnumPriceType.StopLimit : Return "SLT"
            Case EnumPriceType.Limit : Return "LMT"
            Case EnumPriceType.Stop : Return "STP"
            ' Other price types are shown as the first three letters of their name.
            Case Else : Return priceType.ToString.Substring(0, 3)
         End Select
      End Get
   End Property
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property EnterExitColor As SolidColorBrush
      Get
         Return New SolidColorBrush(ToolSet.GetFadedColor(GetBasicEnterExitColor, 80))
      End Get
   End Property
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property LegTypeColor As SolidColorBrush
      Get
         Return New SolidColorBrush(ToolSet.GetFadedColor(GetLegTypeColor, 50))
      End Get
   End Property
   Public ReadOnly Property LegType As String
      Get
         Return OrderPointType.ToString
      End Get
   End Property
   Public ReadOnly Property PositionType As String
      Get
         Return If(EnteringTrade, "Entering", "Exiting")
      End Get
   End Property
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property Time As DateTime
      Get
         Return orderExecutedTime
      End Get
   End Property
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property AveragePrice As Decimal
      Get
         Return executedPrice
      End Get
   End Property
   ''' <summary>
   ''' An exit's profit: its move from the entry price that DrawUp is measured from (the high less
   ''' DrawUp for a long, the low plus DrawUp for a short), in money. An entry, or an exit saved
   ''' without the day's high and low, has none.
   ''' </summary>
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property Pnl As Decimal
      Get
         If EnteringTrade OrElse HighestPrice = 0 Then Return 0
         ' Long: high 12, DrawUp 2, fill 11.5 give 11.5 − 12 + 2 = 1.5 points; short: low 9,
         ' DrawUp 1, fill 9.5 give 0.5 points. Worth then scales these to money.
         Return Worth(If(IsSoldShort, LowestPrice + DrawUp - executedPrice, executedPrice - HighestPrice + DrawUp))
      End Get
   End Property
   ''' <summary>The worst move against the trade (DrawDown) in points and in money; MFE is the best move for it (DrawUp).</summary>
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property MAE As Double
      Get
         Return DrawDown
      End Get
   End Property
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property MAEValue As Decimal
      Get
         Return Worth(DrawDown)
      End Get
   End Property
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property MFE As Double
      Get
         Return DrawUp
      End Get
   End Property
   <Display(AutoGenerateField:=False)>
   Public ReadOnly Property MFEValue As Decimal
      Get
         Return Worth(DrawUp)
      End Get
   End Property
   ''' <summary>What a move of p points is worth on this trade: p times its filled quantity and its quote's multiplier.</summary>
   Private Function Worth(p As Double) As Decimal
      ' A missing quote or zero multiplier counts as 1: 0.25 points × 4 filled × multiplier 50
      ' gives 50.
      Return CDec(p) * filledQuantity * If(Quote Is Nothing OrElse Quote.Multiplier = 0, 1D, Quote.Multiplier)
   End Function
   <garleDor.Attributes.SQLDataTypeDescriptionAttribute(DataType:=SqlDbType.Int),
      garleDor.Attributes.ShowDatabaseField()>
   Public Property StrategyIndex() As Integer = 0
#End Region

End Class
<Serializable(), Bindable(True)>
Public NotInheritable Class BackTestRunSummary : Inherits BaseAbstract
#Region " Constructors "
   Public Sub New()
      ' Defaults to the current time and strategy 0; Net is not derived from Profit and Fees here,
      ' so whoever fills it sets all three.
      StartTimeOfDay = Now
      Strategy = 0
   End Sub
#End Region

#Region " Properties "
   <Display(Name:="Date", Order:=-1), DisplayFormat(DataFormatString:="ddd MMM d, yyyy")>
   Public Property StartTimeOfDay As DateTime
   Public Property Strategy As Integer
   <DisplayFormat(DataFormatString:="{0:0.00###}")>
   Public Property Profit As Double
   <DisplayFormat(DataFormatString:="{0:0.00###}")>
   Public Property Fees As Double
   <DisplayFormat(DataFormatString:="{0:0.00###}")>
   Public Property Net As Double
   Public Property Trades As Integer
   Friend Property Entering_Trades As Integer
   Friend Property Exiting_Trades As Integer
   Friend Property Targets_Hit As Integer
   Friend Property Stopped_Out As Integer
   Public Property Wins As Integer
   Public Property Losses As Integer
   Public Property Quantity As Integer
#End Region
End Class
<Serializable, Bindable(True)>
Public NotInheritable Class BackTestBrokerCost : Inherits BaseAbstract
#Region " Constructors "
    Public Sub New()

   End Sub
#End Region

#Region " Properties "
   Public Property ExitCost As Decimal
   Public Property EntryCost As Decimal

   ''' <summary>
   ''' Per-share-or-lot costs are stored alongside the totals, mirroring the ExitCostPerShareLot and
   ''' EntryCostPerShareLot fields on BackTest.
   ''' </summary>
   Public Property ExitCostPerShareLot As Decimal
   Public Property EntryCostPerShareLot As Decimal
#End Region
    Public Property BackTestGUID As String
End Class
End Namespace
