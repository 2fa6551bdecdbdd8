' Computes a position-in-range percentage, the Williams %R style, of each candle's trigger price
' between the highest high and the lowest low of a candle window, and emits buy or sell signals.
' WilliamRSignalInput holds the window, the trigger price, and separate bullish and bearish
' threshold rules, each with optional custom levels from 0 to 100. It validates those rules and
' tells the form when to show the custom fields. WilliamRSignal.GetData walks the candles, derives
' the range for each one, and passes it to DoCalculations, which compares the percentage with the
' thresholds.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Data

<System.Serializable()>
Public NotInheritable Class WilliamRSignalInput
    Inherits LocalSignalInputBase
    Implements Interfaces.IHistoricalDataWindowSelection, Interfaces.IGenerateDataFormDisplayRules

    Private _Selection_Size As Integer
    Private _Selection_Offset As Integer
    Private _Bullish_Custom As Decimal
    Private _Bearish_Custom As Decimal

    ''' <summary>
    ''' Negative sizes are stored as 0.
    ''' </summary>
    <Attributes.FormSeparatorAttribute("Size")>
    <Display(Description:="Specifies ending position of historical candle selection. Zero denotes no ending selection, while 5 equals 5 candles in the past.")>
    Public Property Selection_Window_Size As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Selection_Size
        End Get
        Set(value As Integer)
            If value < 0 Then value = 0
            _Selection_Size = value
        End Set
    End Property

    ''' <summary>
    ''' Negative shifts are stored as 0.
    ''' </summary>
    <Display(Name:="Selection Shift", Description:="Specifies starting position of historical candle selection. Zero denotes current candle, while 3 equals 3 candles in the past.")>
    Public Property Selection_Shift As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return _Selection_Offset
        End Get
        Set(value As Integer)
            If value < 0 Then value = 0
            _Selection_Offset = value
        End Set
    End Property

    <Display(Description:="Specifies what type of price will trigger.")>
    Public Property Trigger_Price As Data.HistoricalDataPoint.EnumPricePointType

    <Display(Description:="Specifies when bullishness is valid.")>
    <Attributes.FormSeparatorAttribute("Bullish Conditions")>
    Public Property Bullish_When As DataHelper.EnumLevelAboveBelowType
    <Display(Description:="Specifies the price point type used to calculate signal.")>
    <Attributes.FormDisplayTrigger>
    Public Property Bullish_Target As DataHelper.EnumTargetLevels
    ''' <summary>
    ''' Only read when Bullish_Target is Custom. Values are clamped to 0–100, so 120 is stored as
    ''' 100.
    ''' </summary>
    Public Property Bullish_Custom As Decimal
        Get
            Return _Bullish_Custom
        End Get
        Set(value As Decimal)
            _Bullish_Custom = DataHelper.Constrain(value, 0D, 100D)
        End Set
    End Property

    <Display(Description:="Specifies when bearishness is valid.")>
    <Attributes.FormSeparatorAttribute("Bearish Conditions")>
    Public Property Bearish_When As DataHelper.EnumLevelAboveBelowType
    <Display(Description:="Specifies the price point type used to calculate signal.")>
    <Attributes.FormDisplayTrigger>
    Public Property Bearish_Target As DataHelper.EnumTargetLevels
    ''' <summary>
    ''' Only read when Bearish_Target is Custom, and clamped to 0–100 the same way.
    ''' </summary>
    Public Property Bearish_Custom As Decimal
        Get
            Return _Bearish_Custom
        End Get
        Set(value As Decimal)
            _Bearish_Custom = DataHelper.Constrain(value, 0D, 100D)
        End Set
    End Property

    ''' <summary>
    ''' Called with the name of the property that changed. The matching custom field is shown only
    ''' while its target is Custom and hidden otherwise, and any other name returns an empty rule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim R As New Rules.DataFormDisplayRule
        Dim List As New List(Of String)
        Select Case PropertyName
            Case "Bearish_Target"
                List.Add("Bearish_Custom")
                Select Case Me.Bearish_Target
                    Case DataHelper.EnumTargetLevels.Custom
                        R.ShowProperties.AddRange(List)
                    Case Else
                        R.HideProperties.AddRange(List)
                End Select
            Case "Bullish_Target"
                List.Add("Bullish_Custom")
                Select Case Me.Bullish_Target
                    Case DataHelper.EnumTargetLevels.Custom
                        R.ShowProperties.AddRange(List)
                    Case Else
                        R.HideProperties.AddRange(List)
                End Select
        End Select
        GetDataFormDisplayRules = R
    End Function

    Public Overrides ReadOnly Property SubTitle() As String
        Get
            ' Trim removes the leading space when the symbol is empty.
            Return (Me.Symbol + String.Format(" s({0}) o({1}) b({2}) r({3})", Me.Selection_Window_Size, Me.Selection_Shift, Me.Bullish_Target.ToString, Me.Bearish_Target.ToString)).Trim
        End Get
    End Property

    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        ' Settings are rejected only when both the direction and the level match. The same level
        ' with opposite directions is allowed.
        If Me.Bullish_When = Me.Bearish_When AndAlso Me.Bullish_Target = Me.Bearish_Target Then
            Errors.Add("Bullish  & bearish settings can't be the same.")
        End If
        ' The local error is recorded first, and the final answer comes from the base check.
        Return MyBase.IsValid
    End Function

    Public Sub New()
        ' Writes the backing field directly, giving a default window of 14 candles.
        _Selection_Size = 14
        Me.Trigger_Price = Data.HistoricalDataPoint.EnumPricePointType.Close
        Me.Bullish_When = DataHelper.EnumLevelAboveBelowType.Above
        Me.Bullish_Target = DataHelper.EnumTargetLevels.__80
        _Bullish_Custom = 80
        Me.Bearish_When = DataHelper.EnumLevelAboveBelowType.Below
        Me.Bearish_Target = DataHelper.EnumTargetLevels.__20
        _Bearish_Custom = 20
    End Sub

    Public Function GetBullishTargetValue() As Decimal
        Select Case Me.Bullish_Target
            Case DataHelper.EnumTargetLevels.Custom
                GetBullishTargetValue = Me.Bullish_Custom
            Case Else
                ' A preset target's underlying enum value is used directly as the level.
                GetBullishTargetValue = Me.Bullish_Target
        End Select
    End Function
    Public Function GetBearTargetValue() As Decimal
        Select Case Me.Bearish_Target
            Case DataHelper.EnumTargetLevels.Custom
                GetBearTargetValue = Me.Bearish_Custom
            Case Else
                GetBearTargetValue = Me.Bearish_Target
        End Select
    End Function

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class

''' <summary>
''' Add-in body
''' </summary>
<Serializable>
Public NotInheritable Class WilliamRSignal
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo() As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With {.Title = "[i] High / Low % ", .Description = "Signals buy or sell when comparing current candle to high and low levels of past candles.", .UniqueGUID = "81799425-1DBC-4BAD-A4F4-D5FDFC827850", .AddinType = Addin.AddinClassInfo.EnumAddinType.Signals, .QuickInfoURL = "http://www.vendor.example/Help/Manual/Strategy_Reference/Signals/20_Williams_R_Signal.htm", .Released = New Date(2016, 10, 8)}
        End Get
    End Property

    ''' <summary>
    ''' Outputs nothing and skips Process when there are no more candles than the selection span.
    ''' </summary>
    Public Function GetData(ByVal e As WilliamRSignalInput) As Addin.SignalOutput
        Dim Results As New Addin.SignalOutput
        If Not e.IsValid Then
            Results.Errors.Clear()
            Results.Errors.Add(e.Errors)
            If Not Results.Errors.HasErrors Then Results.Errors.Add("Check input")
            Return Results
        End If
        Dim ch As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        ' The index of the first candle that has a full window behind it. Candles before it get no
        ' signal.
        Dim i As Integer = DataHelper.GetSelectionTotalIntervalSpan(e)
        Dim t As Integer = ch.Data.Count
        If t > 0 AndAlso t > i Then
            Dim HighestHigh As Decimal
            ' Starts the running low far above any expected price, so the first candle's low
            ' replaces it.
            Dim LowestLow As Decimal = 200000000000D
            Dim DP As HistoricalDataPoint
            For ii As Integer = i To t - 1
                DP = ch.Data(ii)
                ' With a zero span there is no window, and the high and low accumulate over every
                ' candle seen so far.
                If i = 0 Then
                    HighestHigh = Math.Max(HighestHigh, DP.High)
                    LowestLow = Math.Min(LowestLow, DP.Low)
                Else
                    Dim RangeData As List(Of HistoricalDataPoint) = DataHelper.GetSelectionData(e, ch, ii)
                    ' If the window comes back empty, the previous candle's high and low are kept.
                    If RangeData.Count > 0 Then
                        HighestHigh = RangeData.Max(Function(p) p.High)
                        LowestLow = RangeData.Min(Function(p) p.Low)
                    End If
                End If
                Select Case DoCalculations(DP, HighestHigh, LowestLow, e)
                    Case DataHelper.BullBearBehavior3Options.Bullish
                        Results.Data.Add(New Addin.SignalOutputItem(DP.Low, DP.Date, Addin.SignalOutputItem.EnumSignalType.Buy))
                    Case DataHelper.BullBearBehavior3Options.Bearish
                        Results.Data.Add(New Addin.SignalOutputItem(DP.High, DP.Date, Addin.SignalOutputItem.EnumSignalType.Sell))
                End Select
            Next
            Process(Results, e)
        End If
        GetData = Results
    End Function

    ''' <summary>
    ''' Returns Neutral when the range is flat or negative, or when any step throws, because the
    ''' empty Catch swallows the exception.
    ''' </summary>
    Private Function DoCalculations(ByVal DP2 As HistoricalDataPoint, ByVal HH As Decimal, ByVal LL As Decimal, ByVal e As WilliamRSignalInput) As DataHelper.BullBearBehavior3Options
        Try
            Dim Top As Decimal = HH - LL
            Dim DataPoint As Decimal
            If Top > 0 Then
                ' Gives the trigger price's position in the range as a percentage. For example, a
                ' high of 110, a low of 100 and a close of 108 give 80.
                DataPoint = ((DP2.GetPricePointValue(e.Trigger_Price) - LL) / (Top)) * 100
                Dim TriggerBullish As Decimal = e.GetBullishTargetValue
                Dim TriggerBearish As Decimal = e.GetBearTargetValue
                ' The bullish rule is checked first and returns at once, so when both rules hold
                ' the bullish result wins.
                If e.Include <> Addin.SignalOutputItem.BuySellInclusionFilter.Sell_Only Then
                    Select Case e.Bullish_When
                        Case DataHelper.EnumLevelAboveBelowType.Above
                            ' Strict comparison: with a target of 80, a value of 80 gives nothing
                            ' and 90 is bullish.
                            If TriggerBullish < DataPoint Then Return DataHelper.BullBearBehavior3Options.Bullish
                        Case DataHelper.EnumLevelAboveBelowType.Below
                            If TriggerBullish > DataPoint Then Return DataHelper.BullBearBehavior3Options.Bullish
                    End Select
                End If
                ' Reached when the Include filter skips the bullish rule or that rule does not
                ' fire.
                If e.Include <> Addin.SignalOutputItem.BuySellInclusionFilter.Buy_Only Then
                    Select Case e.Bearish_When
                        Case DataHelper.EnumLevelAboveBelowType.Above
                            If TriggerBearish < DataPoint Then Return DataHelper.BullBearBehavior3Options.Bearish
                        Case DataHelper.EnumLevelAboveBelowType.Below
                            If TriggerBearish > DataPoint Then Return DataHelper.BullBearBehavior3Options.Bearish
                    End Select
                End If
            End If
        Catch

        End Try

        DoCalculations = DataHelper.BullBearBehavior3Options.Neutral
    End Function

End Class
