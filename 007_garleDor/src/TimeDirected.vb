' Holds the settings for a signal that fires at fixed minute intervals during each trading
' session, and generates those signals from loaded price candles. TimeDirectedInput turns its
' minute offsets into a daily window anchored at 9:30 and 16:00, and checks that the window is
' ordered and the step is positive. TimeDirected.GetData calls IsValid first, then loads candles
' for the input. It walks a clock from the first day's start to the last day's end and emits a
' signal for each step that lands inside a session on an allowed day and has a candle at or after
' it. SpecialCandleInput is a separate settings class for comparing a bar's size with recent bars,
' and it is validated the same way.
Imports garleDor.Data
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Addin.Utility


<Global.System.Serializable()> Public NotInheritable Class TimeDirectedInput
    Inherits LocalSignalInputBase


    ''' <summary>
    ''' Defaults give a sell signal every 5 minutes across the full 9:30 to 16:00 window, on
    ''' weekdays only, with normalization off.
    ''' </summary>
    Public Sub New()
        Normalize_Signal = False
        Include = SignalOutputItem.BuySellInclusionFilter.Both
        Starts_Minutes_From_Open = 0
        Ends_Minutes_From_Close = 0
        Minutes_Between_Signals = 5
        Signals = Addin.SignalOutputItem.EnumSignalType.Sell
        Include_Weekends = False
    End Sub

    ''' <summary>
    ''' Overridden only to attach the two configuration attributes; the value lives in a plain
    ''' backing field.
    ''' </summary>
    <Attributes.HidesAtConditionConfiguration(), Attributes.HidesAtChartConfiguration()> _
    Public Overrides Property Invert_Signals As Boolean
        Get
            Return _Invert_Signals
        End Get
        Set(value As Boolean)
            _Invert_Signals = value
        End Set
    End Property
    Dim _Invert_Signals As Boolean

    <Attributes.HidesAtConditionConfiguration(), Attributes.HidesAtChartConfiguration()> _
    Public Overrides Property Normalize_Signal As Boolean
        Get
            Return _Normalize_Signal
        End Get
        Set(value As Boolean)
            _Normalize_Signal = value
        End Set
    End Property
    Dim _Normalize_Signal As Boolean

    <Attributes.HidesAtConditionConfiguration(), Attributes.HidesAtChartConfiguration()> _
    Public Overrides Property Include As SignalOutputItem.BuySellInclusionFilter
        Get
            Return _Include
        End Get
        Set(value As SignalOutputItem.BuySellInclusionFilter)
            _Include = value
        End Set
    End Property
    Dim _Include As SignalOutputItem.BuySellInclusionFilter

    <Display(Description:="Determines what time the signals starts from 9:30 AM EST. Negative and decimal numbers are acceptable. 60 denotes 10:30 AM EST")> _
    Public Property Starts_Minutes_From_Open As Double
        Get
            Return _Starts_Minutes_From_Open
        End Get
        Set(value As Double)
            _Starts_Minutes_From_Open = value
        End Set
    End Property
    Dim _Starts_Minutes_From_Open As Double

    <Display(Description:="Determines what time the signals starts from 4:00 PM EST. Negative and decimal numbers are acceptable. -60 denotes 3:00 PM EST")> _
    Public Property Ends_Minutes_From_Close As Double
        Get
            Return _Ends_Minutes_From_Close
        End Get
        Set(value As Double)
            _Ends_Minutes_From_Close = value
        End Set
    End Property
    Dim _Ends_Minutes_From_Close As Double


    <Display(Description:="Specifies minutes between signals.")> _
    Public Property Minutes_Between_Signals As Double
        Get
            Return _Minutes_Between_Signals
        End Get
        Set(value As Double)
            _Minutes_Between_Signals = value
        End Set
    End Property
    Dim _Minutes_Between_Signals As Double


    <Display(Description:="Specifies the type of signal the settings emit.")> _
    Public Property Signals As SignalOutputItem.EnumSignalType
        Get
            Return _Signals
        End Get
        Set(value As SignalOutputItem.EnumSignalType)
            _Signals = value
        End Set
    End Property
    Dim _Signals As SignalOutputItem.EnumSignalType


    ''' <summary>
    ''' Bindable(False) marks the symbol as not a default binding target; the getter and setter only
    ''' use the backing field.
    ''' </summary>
    <Bindable(False)> _
    Public Overrides Property Symbol As String
        Get
            Return _Symbol
        End Get
        Set(value As String)
            _Symbol = value
        End Set
    End Property
    Dim _Symbol As String


    ''' <summary>
    ''' Shows the window as times of day only, so the date that StartTime and EndTime take from
    ''' MarketMath does not appear. For example, offsets 15 and -30 with a 5-minute step read
    ''' Starts(9:45 AM),Ends(3:30 PM),SP(5) under an English culture.
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Dim s As String = "Starts({0}),Ends({1}),SP({2})"
            Dim _open = StartTime()
            Dim _close = EndTime()
            Return String.Format(s, _open.ToShortTimeString, _close.ToShortTimeString, Minutes_Between_Signals)
        End Get
    End Property

    ''' <summary>
    ''' The parameterless overloads anchor the window on MarketMath's intraday values; only the
    ''' year, month and day of those values are used.
    ''' </summary>
    Public Function StartTime() As DateTime 'Inclusive
        Return StartTime(MarketMath.IntraDayStartTime)
    End Function
    ''' <summary>
    ''' Builds 9:30 on the given date and adds the offset, which may be negative or fractional: 60
    ''' gives 10:30, -15 gives 9:15, and 0.5 gives 9:30:30.
    ''' </summary>
    Public Function StartTime(d As DateTime) As DateTime
        Return New DateTime(d.Year, d.Month, d.Day, 9, 30, 0).AddMinutes(Starts_Minutes_From_Open)
    End Function

    Public Function EndTime() As DateTime 'Inclusive
        Return EndTime(MarketMath.IntraDayEndTime)
    End Function

    Public Function EndTime(d As DateTime) As DateTime
        ' The offset is added to 16:00, so negative values end earlier. Example: -30
        ' gives 15:30, and -60 gives 15:00.
        Return New DateTime(d.Year, d.Month, d.Day, 16, 0, 0).AddMinutes(Ends_Minutes_From_Close)
    End Function

    ''' <summary>
    ''' Clears earlier errors before checking, so repeated calls do not pile up messages; the order
    ''' of the window is compared on a single shared date.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        If StartTime() > EndTime() Then
            Errors.Add("Start time can not be greater than the end time.")
        End If
        ' Written as Not (> 0) so that zero, negatives and NaN all fail; GetData relies on this so
        ' that its clock advances and its loop ends.
        If Not (Minutes_Between_Signals > 0) Then
            Errors.Add("Minutes between signals must be greater than zero.")
        End If

        IsValid = Not Errors.HasErrors
    End Function
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    Public Property Include_Weekends As Boolean

End Class

<Global.System.Serializable()> Public NotInheritable Class TimeDirected
    Inherits SignalBase
    ''' <summary>
    ''' A new info object is built on each read of the property.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo _
                With {.Title = "[i] Time Directed Signal", .Description = "Provides buy /sell signals based on user specified parameters.", _
                .UniqueGUID = "74A397E1-A0CD-409D-85FD-8279F7D08500", .AddinType = AddinClassInfo.EnumAddinType.Signal, .Released = New DateTime(2012, 12, 13), _
                .QuickInfoURL = "http://www.signalhelp.example/datawarehouse/help/manual/05_working_with_the_platform/_strategies/strategy_reference/signals/20_Time_Directed_Signal.htm"}
        End Get
    End Property

    ''' <summary>
    ''' Returns validation errors without touching data; otherwise it needs more than two candles
    ''' and then steps a clock from the first candle's session start to the last candle's session
    ''' end. Each qualifying step yields a signal stamped with the step time, not the candle's time.
    ''' </summary>
    Public Function GetData(ByVal e As TimeDirectedInput) As garleDor.Addin.SignalOutput
        Dim RET As New garleDor.Addin.SignalOutput

        If Not e.IsValid Then
            RET.Errors.Clear()
            ' Copies the input's errors; the generic message is added only if validation failed
            ' without recording one.
            RET.Errors.Add(e.Errors)
            If RET.Errors.HasErrors = False Then
                RET.Errors.Add("Check input")
            End If
            Return RET
        End If

        Dim data As garleDor.Data.HistoricalDataPointChain
        data = e.garleDor.Data.OHLC(e)


        If data.Data.Count > 2 Then

            Dim first As Date = data.Data(0).Date
            Dim last As Date = data.Data(data.Data.Count - 1).Date
            ' The start comes from the first candle's date and the end from the last candle's
            ' date, so the clock runs through the nights and weekends between them.
            Dim startTime As Date = e.StartTime(data.Data(0).Date)
            Dim endTime As Date = e.EndTime(data.Data(data.Data.Count - 1).Date)

            Dim itrator As Date = startTime

            Do While itrator <= endTime

                If itrator >= startTime AndAlso itrator <= endTime Then
                    ' Each step scans the candles from the beginning for the first one at or after
                    ' the step time; once the step passes the last candle, nothing matches.
                    Dim item As garleDor.Data.HistoricalDataPoint = (From d As garleDor.Data.HistoricalDataPoint In data.Data Where d.Date >= itrator).FirstOrDefault()
                    ' A step with no candle at or after it makes no signal. Otherwise the
                    ' step time must fall on a stock-market weekday, unless
                    ' Include_Weekends is set.
                    If item Is Nothing Then

                    ElseIf MarketMath.IsStockMarketDayOfTheWeek(itrator) OrElse e.Include_Weekends Then

                        ' Because the offsets are the same every day, this compares the step's
                        ' time of day with the fixed window. For example, with the defaults the
                        ' 16:05 step is past 16:00 and is skipped, while 9:30 the next morning
                        ' passes.
                        If itrator.TimeOfDay >= e.StartTime(item.Date).TimeOfDay AndAlso itrator.TimeOfDay <= e.EndTime(item.Date).TimeOfDay Then


                            ' Buy signals are priced at the matched candle's low, and sell signals
                            ' at its high.
                            RET.Data.Add(New garleDor.Addin.SignalOutputItem(
                                         If(e.Signals = SignalOutputItem.EnumSignalType.Buy, item.Low, item.High),
                                         itrator, e.Signals))
                        End If
                    End If
                End If

                ' The positive step checked in IsValid keeps the clock moving forward; a
                ' fractional step such as 2.5 minutes gives 9:30, 9:32:30 and 9:35.
                itrator = itrator.AddMinutes(e.Minutes_Between_Signals)

                If itrator > endTime Then
                    Exit Do
                End If

            Loop
        Else
            RET.Errors.Add("Data not ready!")
        End If

        ' The input's flag color is copied whether or not the data was ready.
        RET.Flag_Color = e.Flag_Color

        data = Nothing
        Return RET


    End Function
End Class

<Global.System.Serializable()> _
Public NotInheritable Class SpecialCandleInput
    Inherits LocalSignalInputBase

    ''' <summary>
    ''' Defaults ask for a bar Larger by a factor of 3 against a 4-bar look-back, with a zero
    ''' minimum and maximum, which the descriptions treat as no limit.
    ''' </summary>
    Public Sub New()

        Must_Be = DataHelper.SizeComparer.Larger
        Size_Difference = 3
        Look_Back_Bars = 4
        Minimum_Bar_Size = 0
        Maximum_Bar_Size = 0

    End Sub

    Public Property Must_Be As DataHelper.SizeComparer

    <Display(Description:="Size comparison difference i.e. 2x, 3x 4x.")>
    Public Property Size_Difference As Single

    <Display(Description:="Specifies the number of bars to look back to calculate the average bar size for comparison. Zero denotes no look back.")>
    Public Property Look_Back_Bars As Integer

    <Display(Description:="Minimum size of bar in money units. Zero denotes no minimum. Decimals are allowed.")>
    Public Property Minimum_Bar_Size As Double

    <Display(Description:="Maximum size of bar in money units. Zero denotes no maximum. Decimals are allowed.")>
    Public Property Maximum_Bar_Size As Double

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Trim removes the leading space when Symbol is empty or Nothing.
            Return (Symbol & " " & $"LB({Look_Back_Bars}),MN({Minimum_Bar_Size}),MX({Maximum_Bar_Size}),MB({Must_Be.ToString})").Trim
        End Get
    End Property

    ''' <summary>
    ''' Size_Difference must be positive; the other three are checked against -1 so that zero, which
    ''' their descriptions treat as no limit or no look-back, still passes.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Errors.Clear()

        TechnicalInputBase.AddMustBeGreaterThanZeroError(Errors, "Size Difference", Size_Difference)
        TechnicalInputBase.AddMustBeGreaterThan(Errors, "Look Back Bars", Look_Back_Bars, -1)
        TechnicalInputBase.AddMustBeGreaterThan(Errors, "Maximum Bar Size", Maximum_Bar_Size, -1)
        TechnicalInputBase.AddMustBeGreaterThan(Errors, "Minimum Bar Size", Minimum_Bar_Size, -1)

        IsValid = Not Errors.HasErrors
    End Function

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
