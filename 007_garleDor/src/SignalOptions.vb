' Generates buy and sell signals from OHLC candles in three ways. One finds a candle whose size
' differs from the average of the bars before it by a set factor. One finds a single candle
' crossing a moving average by a minimum share of its range. One finds a fast and a slow moving
' average crossing each other. Each signal class validates its matching input type first, then
' loads candles through e.garleDor.Data.OHLC, collects dated SignalOutputItem entries and passes
' the output to Process before returning it. Invalid input and unready data come back as error
' text in the output rather than as signals.
#Region "Imports"

Imports System.ComponentModel
Imports garleDor.Abstracts
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Addin.SignalOutputItem
Imports garleDor.Addin.EventArguments
Imports System.ComponentModel.DataAnnotations.Schema
Imports garleDor.Interfaces
Imports System.Windows.Media
#End Region

#Region "Special Candle Signals"


''' <summary>
''' Scans every bar after the look-back window and flags bars that are much larger or much smaller
''' than the average size of the Look_Back_Bars bars just before them.
''' </summary>
<Serializable>
Public NotInheritable Class SpecialCandle
    Inherits LocalSignalBase
    ''' <summary>
    ''' A new AddinClassInfo is built on every read, so callers never share or change one instance.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim ret As New Addin.AddinClassInfo With {.Title = "[i] Special Candle Finder", .Description = "Provides buy /sell signals when a special candle occurs when compared to past candles."}
            With ret
                .UniqueGUID = "DDD5C24A-A02F-4392-9A80-A10FB6936A8A"
                .AddinType = Addin.AddinClassInfo.EnumAddinType.Prototype
                .Released = New Date(2012, 12, 1)
                .QuickInfoURL = "http://help.example/datawarehouse/help/manual/05_working_with_the_platform/_strategies/strategy_reference/signals/20_Special_Candle_Finder.htm"


            End With
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Follows the same steps as the other signal classes: validate, fetch OHLC data, check there
    ''' is enough history, scan, then hand the result to Process.
    ''' </summary>
    Public Overloads Function GetData(e As SpecialCandleInput) As Addin.SignalOutput

        Dim _result As New Addin.SignalOutput
        If Not e.IsValid Then
            _result.Errors.Clear()
            _result.Errors.Add(e.Errors)
            ' The generic message makes sure the output carries at least one error even when
            ' IsValid failed without recording a reason.
            If Not _result.Errors.HasErrors Then _result.Errors.Add("Check input")
            Return _result
        End If


        Dim m_data As Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)


        Dim upperBound As Integer = m_data.Data.Count
        ' The scan needs more than Look_Back_Bars + 1 bars. For example, Look_Back_Bars 5 needs at
        ' least 7 bars, otherwise nothing is scanned.
        If upperBound <= 0 OrElse upperBound <= (e.Look_Back_Bars + 1) Then
            _result.Errors.Add("Data not ready!")
            Return _result
        End If

        Dim maxIdx = upperBound - 1
        ' Starting at Look_Back_Bars keeps Skip(I - Look_Back_Bars) from going negative. With a
        ' look-back of 5 and I = 5, Skip(0).Take(5) averages bars 0 to 4, the five bars before bar
        ' I.
        Dim minIdx As Integer = e.Look_Back_Bars

        Dim _lookBackAvg As Double = 0
        Dim _currentVal As Double = 0
        Dim _isSpecial As Boolean = False
        Dim histData As Data.HistoricalDataPoint
        Try
            For I = minIdx To maxIdx
                histData = m_data.Data(I)
                ' Neutral bars never produce a signal because they have no buy or sell direction.
                If histData.IsNeutral() Then Continue For

                ' With a look-back of 1 or less the average stays 0. Larger then accepts any bar
                ' with a size above zero, and Smaller cannot fire for non-negative sizes.
                If e.Look_Back_Bars > 1 Then
                    _lookBackAvg = m_data.Data.Skip(I - e.Look_Back_Bars).Take(e.Look_Back_Bars).Average(Function(p) p.FullSize)
                Else
                    _lookBackAvg = 0
                End If

                _currentVal = histData.FullSize

                _isSpecial = False
                If e.Must_Be = DataHelper.SizeComparer.Larger Then
                    ' The average is scaled up before the comparison. An average of 1.5 with
                    ' Size_Difference 2 needs a bar larger than 3.0.
                    _isSpecial = _lookBackAvg * e.Size_Difference < _currentVal
                Else
                    ' Otherwise the scaled bar must be below the average. For example, average
                    ' 2.0 and Size_Difference 2 need a bar smaller than 1.0.
                    _isSpecial = _currentVal * e.Size_Difference < _lookBackAvg
                End If

                If _isSpecial Then
                    ' A limit of zero means that side is unbounded. With Maximum 5 and Minimum 0,
                    ' a bar of size 6 is rejected and a bar of size 0.5 passes.
                    _isSpecial = If(e.Maximum_Bar_Size > 0, histData.FullSize <= e.Maximum_Bar_Size, True) AndAlso If(e.Minimum_Bar_Size > 0, histData.FullSize >= e.Minimum_Bar_Size, True)
                End If

                If _isSpecial Then
                    ' Bullish bars give a buy priced at the bar's low, and other bars give a sell
                    ' priced at its high.
                    _result.Data.Add(New SignalOutputItem(If(histData.IsBullish, histData.Low, histData.High), histData.Date, If(histData.IsBullish, EnumSignalType.Buy, EnumSignalType.Sell)))
                End If
            Next
        Catch
        End Try

        histData = Nothing
        Process(_result, e)
        m_data = Nothing
        Return _result

    End Function
End Class

''' <summary>
''' Options for the single-candle crossing signal. The two bar-size limits are filtered in GetData
''' by DataHelper.MeetsMaximumCandleSize and DataHelper.MeetsMinimumCandleSize.
''' </summary>
<Serializable>
Public NotInheritable Class MACandleCrossesInput
    Inherits LocalSignalInputBase

    Public Property Price_Type As Data.HistoricalDataPointChain.EmumValueType = Data.HistoricalDataPointChain.EmumValueType.Close
    Public Property Moving_Average_Type As DataHelper.MovingAverageList = DataHelper.MovingAverageList.Sma


    Private _Period As Integer = 12
    Public Property Period As Integer
        Get
            Return _Period
        End Get
        Set(value As Integer)
            ' The setter passes the value through DataHelper.Constrain with bounds 0 and
            ' Integer.MaxValue before storing it as an Integer.
            _Period = CInt(DataHelper.Constrain(value, 0, Integer.MaxValue, True))
        End Set
    End Property
    ''' <summary>
    ''' GetData divides this by 100 with the floating "/" operator, so 40 becomes 0.4 rather than
    ''' integer 0.
    ''' </summary>
    <Display(Description:="Percentage of penetration of candle up or down through moving average.")>
    Public Property Penatration_1_to_100 As Integer = 40

    <Display(Description:="Minimum size of bar in money units. Zero denotes no minimum. Decimals are allowed.")>
    Public Overloads Property Minimum_Bar_Size As Decimal
        Get
            Return _Minimum_Bar_Size
        End Get
        Set(value As Decimal)
            _Minimum_Bar_Size = DataHelper.Constrain(value, 0D, Decimal.MaxValue, True)
        End Set
    End Property

    <Display(Description:="Maximum size of bar in money units. Zero denotes no maximum. Decimals are allowed.")>
    Public Overloads Property Maximum_Bar_Size As Decimal
        Get
            Return _Maximum_Bar_Size
        End Get
        Set(value As Decimal)
            _Maximum_Bar_Size = DataHelper.Constrain(value, 0D, Decimal.MaxValue, True)
        End Set
    End Property
    Private _Minimum_Bar_Size As Decimal
    Private _Maximum_Bar_Size As Decimal

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return MyBase.GetAutoInputTitle
        End Get
    End Property

    ''' <summary>
    ''' Always reports the request as safe.
    ''' </summary>
    Public Overloads Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
End Class


''' <summary>
''' Emits a buy when a candle crosses above the moving average and a sell when it crosses below. In
''' both cases the candle must reach far enough past the average.
''' </summary>
<Serializable>
Public NotInheritable Class MACandleCrosses
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim ret As New Addin.AddinClassInfo With {.Title = "[i] Candle Crossing Moving Average", .Description = "Provides buy /sell signals based a single candle crossing a moving average."}
            With ret
                .UniqueGUID = "C2B3A228-CBA1-4A08-9851-2A59E0B3A885"
                .AddinType = Addin.AddinClassInfo.EnumAddinType.Prototype
                .Released = New Date(2012, 12, 3)
                .QuickInfoURL = "http://help.example/datawarehouse/help/manual/05_working_with_the_platform/_strategies/strategy_reference/signals/20_candle_crossing_moving_average.htm"

            End With
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Walks the points of the first moving-average series and matches each one to the candle with
    ''' the same date and to the candle just before it.
    ''' </summary>
    Public Overloads Function GetData(e As MACandleCrossesInput) As Addin.SignalOutput

        Dim _result As New Addin.SignalOutput


        If Not e.IsValid Then
            _result.Errors.Clear()
            _result.Errors.Add(e.Errors)
            If Not _result.Errors.HasErrors Then _result.Errors.Add("Check input")
            Return _result
        End If

        Dim histdata = e.garleDor.Data.OHLC(e)
        If Not histdata.IsDataReady Then
            _result.Errors.Add("Data not ready!")
            Return _result

        End If
        Dim ma = DataHelper.GetMovingAverageLine(e, histdata, e.Moving_Average_Type)
        If Not ma.Data.Any Then
            _result.Errors.Add("No data")
            Return _result
        End If

        ' Only the first series of the moving-average line is used.
        Dim _data = ma.Data(0)
        Dim _mas As Decimal

        Dim _currSignal As SignalOutputItem = New SignalOutputItem
        Dim _candle As Data.HistoricalDataPoint
        Dim _previousBar As Data.HistoricalDataPoint
        Dim _pointDate As DateTime = Me.Now

        For Each pnt In _data.Data
            _mas = pnt.Value
            ' Points with a zero or negative average are skipped, such as points where the average
            ' has no value yet.
            If _mas <= 0 Then Continue For


            _pointDate = pnt.Date
            ' The candle is found by an exact date match, searching all candles again for every
            ' average point.
            _candle = histdata.Data.Where(Function(i) i IsNot Nothing AndAlso i.Date = _pointDate).FirstOrDefault

            ' The first candle, index 0, has no previous bar, so a cross cannot be judged there.
            If _candle Is Nothing OrElse histdata.IndexOf(_candle) < 1 Then Continue For
            _previousBar = histdata.Data(histdata.IndexOf(_candle) - 1)
            If _candle Is Nothing OrElse _previousBar Is Nothing Then Continue For


            ' Size filters run before the cross test, so oversized or undersized candles never
            ' signal.
            If Not DataHelper.MeetsMaximumCandleSize(_candle, e.Maximum_Bar_Size) Then Continue For
            If Not DataHelper.MeetsMinimumCandleSize(_candle, e.Minimum_Bar_Size) Then Continue For

            If DataHelper.CrossesAbove(_previousBar, _candle, _mas) Then
                ' The high must sit past the average by more than the penetration share of the
                ' range. With high 10, low 8, average 9 and penetration 40: 1 > 2 × 0.4 = 0.8, so
                ' a buy at 8 is emitted.
                If Math.Abs(_candle.High - _mas) > Math.Abs(_candle.High - _candle.Low) * (e.Penatration_1_to_100 / 100) Then
                    _currSignal = New SignalOutputItem
                    With _currSignal
                        .Value = _candle.Low
                        .Date = pnt.Date
                        .SignalType = EnumSignalType.Buy

                    End With
                    _result.Data.Add(_currSignal)
                End If

            ElseIf DataHelper.CrossesBelow(_previousBar, _candle, _mas) Then
                ' This mirrors the buy test using the low. With high 10, low 8, average 9.5 and
                ' penetration 40: 1.5 > 0.8, so a sell at 10 is emitted.
                If Math.Abs(_candle.Low - _mas) > Math.Abs(_candle.High - _candle.Low) * (e.Penatration_1_to_100 / 100) Then
                    _currSignal = New SignalOutputItem
                    With _currSignal
                        .Value = _candle.High
                        .Date = pnt.Date
                        .SignalType = EnumSignalType.Sell
                    End With
                    _result.Data.Add(_currSignal)
                End If
            End If

        Next
        Process(_result, e)
        Return _result

    End Function
End Class

''' <summary>
''' Options for the two-average crossing signal. GetData copies these options once for each period.
''' </summary>
<Serializable>
Public NotInheritable Class MAPairCrossesInput
    Inherits LocalSignalInputBase


    ''' <summary>
    ''' When set, GetData puts the previous trading day's candles in front of the current data
    ''' before either average is computed.
    ''' </summary>
    <Display(Description:="Appends the previous trading day to historical data. This feature allows the moving average calculation to include the previous days data also.")>
    <FormSeparator>
    Public Property Append_Previous_Trading_Day As Boolean

    <FormSeparator>
    Public Property Moving_Average_Type As DataHelper.MovingAverageList = DataHelper.MovingAverageList.Sma


    Public Property Slow_Price_Type As Data.HistoricalDataPointChain.EmumValueType = Data.HistoricalDataPointChain.EmumValueType.Close
    Public Property Slow_Period As Integer = 12

    <Display(Description:="Specifies the number of periods to offset data points. To shift data points forward in time use a 1 or greater. To shift them backward use -1 or lesser.")>
    Public Property Slow_Period_Offset As Decimal = 0

    Public Property Fast_Price_Type As Data.HistoricalDataPointChain.EmumValueType = Data.HistoricalDataPointChain.EmumValueType.Close
    Public Property Fast_Period As Integer = 5

    ''' <summary>
    ''' Hidden from the form. GetData sets Period on its copies to the slow or fast value before
    ''' building each average.
    ''' </summary>
    <HideFormMember>
    Public Property Period As Integer = 5

    ''' <summary>
    ''' Both periods must be at least 1, and Slow_Period must be at least Fast_Period, so equal
    ''' values pass. Slow 12 with Fast 5 passes, while Slow 5 with Fast 12 fails.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Me.Errors.Clear()
        If Slow_Period < 1 OrElse Fast_Period < 1 Then
            Me.Errors.Add("Input values must be greater than zero.")
            Return False
        End If

        If Slow_Period >= Fast_Period Then Return True

        Me.Errors.Add("Slow period is less than the fast period.")
        Return False
    End Function

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The offset, {5}, is printed inside the slow group after the slow period. Underscores
            ' in price-type names become spaces, giving text such as "Sma S(Close 12 0) F(Close
            ' 5)" after the symbol.
            Return String.Format(Symbol + " {0} S({1} {2} {5}) F({3} {4}) ", Moving_Average_Type.ToString, Slow_Price_Type.ToString.Replace("_", " "), Slow_Period, Fast_Price_Type.ToString.Replace("_", " "), Fast_Period, Slow_Period_Offset)
        End Get
    End Property

    ''' <summary>
    ''' Always reports the request as safe.
    ''' </summary>
    Public Overloads Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Emits buy and sell signals where a fast and a slow moving average cross. The crossing detection
''' itself is done in DataHelper.ToPairCrossingBuySellSignals.
''' </summary>
<Serializable>
Public NotInheritable Class MAPairCrosses
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim ret As New Addin.AddinClassInfo With {.Title = "[i] Moving Average Pair Crosses", .Description = "Provides buy /sell signals based on Moving Average values crossing."}
            With ret
                .UniqueGUID = "3029E6D9-6B20-4881-B5C2-014F160D5927"
                .AddinType = Addin.AddinClassInfo.EnumAddinType.Prototype
                .Released = New Date(2013, 1, 15)
                .QuickInfoURL = "http://help.example/datawarehouse/help/manual/05_working_with_the_platform/_strategies/strategy_reference/signals/20_Moving_Average_Pair_Crosses.htm"
            End With
            Return ret
        End Get
    End Property

    Public Overloads Function GetData(e As MAPairCrossesInput) As Addin.SignalOutput

        Dim _result As New Addin.SignalOutput
        If Not e.IsValid Then
            _result.Errors.Clear()
            _result.Errors.Add(e.Errors)
            If Not _result.Errors.HasErrors Then _result.Errors.Add("Check input")
            Return _result
        End If

        Dim histdata = e.garleDor.Data.OHLC(e)
        ' The previous day is fetched only when the current data is ready. The current candles are
        ' then appended to it, so the merged chain starts with the earlier day. If that day is
        ' missing, the method stops with an error.
        If histdata.IsDataReady AndAlso e.Append_Previous_Trading_Day Then
            Dim h = e.garleDor.Data.OHLC(e.Symbol, e.Interval, MarketMath.GetPreviousTradingDay(e.DataSourceContext.CurrentTime, True))
            If h Is Nothing OrElse Not h.IsDataReady Then
                _result.Errors.Add("Previous trading day not ready")
                Return _result
            End If
            h.AddRange(histdata.Data)
            histdata = h
        End If


        If Not histdata.IsDataReady Then
            _result.Errors.Add("Data not ready!")
            Return _result
        End If

        ' Period, Fast_Period and Slow_Period are all set to the slow value on the copy, so the
        ' copy carries a single period.
        Dim _slowinput As MAPairCrossesInput = e.Copy
        _slowinput.Period = e.Slow_Period
        _slowinput.Fast_Period = e.Slow_Period
        _slowinput.Slow_Period = e.Slow_Period

        Dim slowma = DataHelper.GetMovingAverageLine(_slowinput, histdata, _slowinput.Moving_Average_Type)

        If Not slowma.Data.Any Then
            _result.Errors.Add("No data")
            Return _result
        End If

        ' This is the same pattern with the fast value, on a separate copy so neither average's
        ' settings affect the other.
        Dim _fastinput As MAPairCrossesInput = e.Copy
        _fastinput.Period = e.Fast_Period
        _fastinput.Fast_Period = e.Fast_Period
        _fastinput.Slow_Period = e.Fast_Period

        Dim fastma = DataHelper.GetMovingAverageLine(_fastinput, histdata, _fastinput.Moving_Average_Type)

        If Not fastma.Data.Any Then
            _result.Errors.Add("No data")
            Return _result
        End If

        ' The first series of the fast line is passed as the first argument to the crossing
        ' helper, and the first series of the slow line as the second.
        Dim slowdat = fastma.Data(0)
        Dim fastdat = slowma.Data(0)

        ' _result is replaced by the helper's output. The slow offset and the interval are passed
        ' along with both series.
        _result = DataHelper.ToPairCrossingBuySellSignals(slowdat, fastdat, e.Slow_Period_Offset, e.Interval)


        Process(_result, e)
        Return _result
    End Function
End Class

''' <summary>
''' Base for signal inputs, providing the options that ISignalOptions exposes.
''' </summary>
<Serializable>
Public Class LocalSignalInputBase
    Inherits LocalSignalInputSuperBase
    Implements ISignalOptions


    Public Overridable Property Invert_Signals As Boolean Implements ISignalOptions.Invert_Signals
    Public Overridable Property Normalize_Signal As Boolean Implements ISignalOptions.Normalize_Signal
    ''' <summary>
    ''' By default both buy and sell signals are included. Unlike the three properties above it,
    ''' Flag_Color is not overridable.
    ''' </summary>
    Public Overridable Property Include As BuySellInclusionFilter = BuySellInclusionFilter.All Implements ISignalOptions.Include
    Public Property Flag_Color As Color = Colors.DarkKhaki Implements ISignalOptions.Flag_Color

    ''' <summary>
    ''' Always reports the request as safe.
    ''' </summary>
    Public Overloads Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
End Class
#End Region
