' Calculates position size and projected profit for a trade setup. Each input setter clamps where
' limits apply, stores the value and calls Update, which raises OnUpdate so a view can refresh.
' Shares come from the risked share of funds divided by the entry price. Gain and loss are that
' share count times the distance to the target and to the stop. The per-trade result feeds the
' daily, weekly, yearly and monthly projections.
Imports garleDor.Abstracts

Public NotInheritable Class TradeCalculatorHelper
	Inherits BaseAbstract

#Region "Enums"

	Public Enum EnumEquityType
		Stock = 1
		[Option]
	End Enum

#End Region

#Region "Events"

	Public Delegate Sub OnUpdateEventHandler()
	Public Event OnUpdate As OnUpdateEventHandler

#End Region

#Region "Properties"


	''' <summary>
	''' These are the caps the setters apply. Changing them later does not re-clamp values already
	''' stored.
	''' </summary>
	Public MaxFunds As Decimal = 100000000D
	Public MaxPriceEntry As Decimal = 10000D

	Private TotalFunds_ As Decimal = 10000D

	Private LimitRiskAt10PCT_ As Boolean = True

	Public Property LimitRiskAt10PCT As Boolean
		Get
			Return LimitRiskAt10PCT_
		End Get
		Set(ByVal value As Boolean)
			LimitRiskAt10PCT_ = value
			Update()
		End Set
	End Property

	Public Property TotalFunds As Decimal
		Get
			Return TotalFunds_
		End Get
		Set(ByVal value As Decimal)
			' For example, -50 is stored as 0 and 200000000 as MaxFunds.
			value = Clamp(value, 0, MaxFunds)
			TotalFunds_ = value
			Update()
		End Set
	End Property

	Private RiskPCT_ As Decimal = 3
	Public Property RiskPCT As Decimal
		Get
			Return RiskPCT_
		End Get
		Set(ByVal value As Decimal)
			value = Clamp(value, 0, 100)
			RiskPCT_ = value
			Update()
		End Set
	End Property

	Private Function Clamp(ByVal iValue As Decimal, ByVal iMin As Decimal, ByVal iMax As Decimal) As Decimal
		If iValue < iMin Then iValue = iMin
		If iValue > iMax Then iValue = iMax
		Return iValue
	End Function

	Private PriceEntry_ As Decimal = 5

	Public Property PriceEntry As Decimal
		Get
			Return PriceEntry_
		End Get
		Set(ByVal value As Decimal)
			value = Clamp(value, 0, MaxPriceEntry)
			PriceEntry_ = value
			Update()
		End Set
	End Property

	Private PriceStop_ As Decimal = 4.75D

	Public Property PriceStop As Decimal
		Get
			Return PriceStop_
		End Get
		Set(ByVal value As Decimal)
			value = Clamp(value, 0, MaxPriceEntry)
			PriceStop_ = value
			Update()
		End Set
	End Property

	Private PriceTarget_ As Decimal = 5.5D
	Public Property PriceTarget As Decimal
		Get
			Return PriceTarget_
		End Get
		Set(ByVal value As Decimal)
			value = Clamp(value, 0, MaxPriceEntry)
			PriceTarget_ = value
			Update()
		End Set
	End Property


	''' <summary>
	''' Stored as an Integer, so a fractional value set through the Decimal property is rounded, for
	''' example 30.6 to 31.
	''' </summary>
	Private WinPCT_ As Integer = 30

	Public Property WinPCT As Decimal
		Get
			Return WinPCT_
		End Get
		Set(ByVal value As Decimal)
			WinPCT_ = value
			Update()
		End Set
	End Property

	''' <summary>
	''' Also an Integer behind a Decimal property, so fractional trade counts are rounded on set.
	''' </summary>
	Private TradesPerDay_ As Integer = 5

	Public Property TradesPerDay As Decimal
		Get
			Return TradesPerDay_
		End Get
		Set(ByVal value As Decimal)
			TradesPerDay_ = value
			Update()
		End Set
	End Property

	Public Function GetTotalRiskInDollars() As Decimal
		If RiskPCT = 0 Then Return 0
		' With the defaults, 10000 at 3% gives 300.
		Return TotalFunds * (RiskPCT / 100D)

	End Function

	Public Function GetShares() As Long
		' Options are counted in contracts of 100. For example, 60 raw shares give 0.6, which
		' rounds to 1. Math.Round rounds halves to even, so 150 gives 2.
		Return Math.Round(GetSharesNonEquityTypeCalcRaw() / If(EquityType = EnumEquityType.Stock, 1, 100), 0)
	End Function

	Public Function GetSharesNonEquityTypeCalcRaw() As Long
		' An entry price of 0 or less returns the default, 0.
		If PriceEntry > 0 Then
			' With the defaults, 10000 * 0.03 / 5 = 60 shares.
			Dim x As Decimal = ((TotalFunds * (RiskPCT / 100D)) / PriceEntry)
			Return Convert.ToInt64(x)
		End If
	End Function


	Public Function GetGain() As Decimal
		' Uses the raw share count regardless of EquityType. The defaults give 60 * |5 - 5.5| =
		' 30.
		Return GetSharesNonEquityTypeCalcRaw() * Math.Abs(PriceEntry - PriceTarget)
	End Function

	Public Function GetLoss() As Decimal
		' Negated so losses are negative. The defaults give -(60 * 0.25) = -15.
		Return (GetSharesNonEquityTypeCalcRaw() * Math.Abs(PriceEntry - PriceStop)) * -1
	End Function


	Public Function GetPerTradeProfitability() As Decimal
		' Passes the win percentage together with the positive gain and the negative loss.
		Return MarketMath.Profitability(WinPCT, GetGain(), GetLoss())
	End Function

	Public Function GetDailyTradeProfitability() As Decimal
		Return GetPerTradeProfitability() * TradesPerDay
	End Function

	Public Function GetWeeklyTradeProfitability() As Decimal
		' Assumes five trading days per week. The yearly figure uses 52 weeks, and the monthly one
		' divides the yearly by 12.
		Return GetDailyTradeProfitability() * 5
	End Function

	Public Function GetMonthlyTradeProfitability() As Decimal
		Return GetYearlyTradeProfitability() / 12D
	End Function

	Public Function GetYearlyTradeProfitability() As Decimal
		Return GetWeeklyTradeProfitability() * 52
	End Function

	''' <summary>
	''' Set to True to change several inputs without raising OnUpdate, then call Update once.
	''' </summary>
	Public Property SuppressUpdate As Boolean = False
	Private EquityType__ As EnumEquityType = EnumEquityType.Stock
	Public Property EquityType As EnumEquityType
		Get
			Return EquityType__
		End Get
		Set(ByVal value As EnumEquityType)
			EquityType__ = value
			Update()
		End Set
	End Property
#End Region


#Region "Sub - Constructors"


	Sub New()

	End Sub

	Sub New(ByVal e As XElement)
		' Fills the calculator from XML through the base class Load.
		Load(e)
	End Sub


#End Region


#Region "Softfunctions"

	Public Sub Update()
		' The flag stays True while handlers run, so property sets made inside a handler do not
		' raise OnUpdate again. If a handler throws, the flag stays True and blocks later updates.
		If SuppressUpdate = False Then
			SuppressUpdate = True
			RaiseEvent OnUpdate()
			SuppressUpdate = False
		End If
	End Sub

#End Region



End Class
