Namespace Abstracts

    ''' <summary>
    ''' Market arithmetic: offsets and share conversions, profit and percentage change, and the
    ''' trading calendar (US equity session 9:30 to 16:00 Eastern, Monday to Friday).
    ''' </summary>
    Public Module MarketMath

        Public Enum EnumShareConversionType
            Shares
            Lot
            By_Dollar_Amount
            Percent
            None = Shares
            By_Shares_or_Lots = Lot
            ValueToQuantity = By_Dollar_Amount
        End Enum

        Public Enum EnumShareConversionTypeRoundingDirection
            Round
            Down
            Up
            RoundDown = Down
        End Enum

        Public Enum EnumMathCalculationTypes
            Avg
            Sum
            Min
            Max
        End Enum

        Private ReadOnly SessionStart As New TimeSpan(9, 30, 0)
        Private ReadOnly SessionEnd As New TimeSpan(16, 0, 0)
        Private Const SharesPerLot As Integer = 100

        ''' <summary>The current time in New York.</summary>
        Public Function TimeEST() As DateTime
            For Each id In {"Eastern Standard Time", "America/New_York"}
                Try
                    Return TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.FindSystemTimeZoneById(id))
                Catch
                End Try
            Next
            Return DateTime.UtcNow.AddHours(-5)
        End Function

        ''' <summary>The offset of Value in its unit, in price: a percentage or basis points of Price, ticks of the quote's MinTick.</summary>
        Public Function GetOffsetPrice(Price As Decimal, Value As Decimal, Unit As Enums.EnumAmountUnit, q As Quote) As Decimal
            Select Case Unit
                Case Enums.EnumAmountUnit.Percentage : Return Price * Value / 100D
                Case Enums.EnumAmountUnit.Basis_Points : Return Price * Value / 10000D
                Case Enums.EnumAmountUnit.Tick : Return Value * If(q IsNot Nothing AndAlso q.MinTick > 0, q.MinTick, 0.01D)
                Case Else : Return Value
            End Select
        End Function

        ''' <summary>
        ''' A quantity from Value: shares as they are, lots of 100 shares, or a dollar amount (or
        ''' percent) divided by the quote's price, rounded as asked.
        ''' </summary>
        Public Function ConvertShares(q As Quote, ConvertUsing As CommonShared.EnumQuotePriceType, Value As Decimal, Type As EnumShareConversionType, Rounding As EnumShareConversionTypeRoundingDirection, Digits As Integer) As Decimal
            Dim r As Decimal = Value
            Select Case Type
                Case EnumShareConversionType.Lot
                    r = Value * SharesPerLot
                Case EnumShareConversionType.By_Dollar_Amount
                    Dim p As Decimal = If(q Is Nothing, 0D, q.GetPriceFromPriceType(ConvertUsing))
                    If p = 0 Then Return 0
                    r = Value / (p * If(q.Multiplier > 0, q.Multiplier, 1))
            End Select
            Dim f As Decimal = CDec(Math.Pow(10, Digits))
            Select Case Rounding
                Case EnumShareConversionTypeRoundingDirection.Down : Return Math.Floor(r * f) / f
                Case EnumShareConversionTypeRoundingDirection.Up : Return Math.Ceiling(r * f) / f
                Case Else : Return Math.Round(r, Digits)
            End Select
        End Function

        Public Function ConvertShares(q As Quote, Value As Decimal, Type As EnumShareConversionType, Rounding As EnumShareConversionTypeRoundingDirection, Digits As Integer) As Decimal
            Return ConvertShares(q, CommonShared.EnumQuotePriceType.Last, Value, Type, Rounding, Digits)
        End Function

        Public Function PercentageChangeNoRounding(From As Decimal, [To] As Decimal) As Decimal
            If From = 0 Then Return 0
            Return ([To] - From) / From * 100D
        End Function

        Public Function PercentageChange(From As Decimal, [To] As Decimal) As Decimal
            Return Math.Round(PercentageChangeNoRounding(From, [To]), 2)
        End Function

        ''' <summary>The gain from Entry to [Exit]: per share, or for the quantity.</summary>
        Public Function Profit(Entry As Decimal, [Exit] As Decimal, Quantity As Decimal, PerUnit As Boolean) As Decimal
            Return ([Exit] - Entry) * If(PerUnit, 1D, Quantity)
        End Function

        Public Function Cost(Price As Decimal, Quantity As Decimal, Total As Boolean) As Decimal
            Return Price * If(Total, Quantity, 1D)
        End Function

        ''' <summary>The expected result of a trade that wins WinPercentage percent of the time.</summary>
        Public Function Profitability(WinPercentage As Decimal, Gain As Decimal, Loss As Decimal) As Decimal
            Dim w = WinPercentage / 100D
            Return w * Math.Abs(Gain) - (1D - w) * Math.Abs(Loss)
        End Function

        ''' <summary>The value of a position; short positions count negative.</summary>
        Public Function CalulateMarketValue(Price As Decimal, Quantity As Integer, IsSoldShort As Boolean, Multiplier As Decimal) As Decimal
            Return Price * Quantity * If(Multiplier = 0, 1D, Multiplier) * If(IsSoldShort, -1D, 1D)
        End Function

        Public Function CalcMath(Values As IEnumerable(Of Double), Type As EnumMathCalculationTypes) As Double
            If Values Is Nothing OrElse Not Values.Any Then Return 0
            Select Case Type
                Case EnumMathCalculationTypes.Sum : Return Values.Sum
                Case EnumMathCalculationTypes.Min : Return Values.Min
                Case EnumMathCalculationTypes.Max : Return Values.Max
                Case Else : Return Values.Average
            End Select
        End Function

        ''' <summary>A time as a number for chart geometry (days, OLE automation date).</summary>
        Public Function DateToValue(d As DateTime) As Decimal
            Return CDec(d.ToOADate)
        End Function

        Public Function IsWeekend(d As DateTime) As Boolean
            Return d.DayOfWeek = DayOfWeek.Saturday OrElse d.DayOfWeek = DayOfWeek.Sunday
        End Function

        Public Function IsWeekday() As Boolean
            Return IsWeekday(Now)
        End Function

        Public Function IsWeekday(d As DateTime) As Boolean
            Return Not IsWeekend(d)
        End Function

        Public Function IsStockMarketDayOfTheWeek(d As DateTime) As Boolean
            Return IsWeekday(d)
        End Function

        Public Function IsMonthBetweenMonths(d As DateTime, From As DateTime, [To] As DateTime) As Boolean
            Return d >= From AndAlso d < [To]
        End Function

        ''' <summary>The price rounded to the nearest tick (unchanged without a tick).</summary>
        Public Function Round(Price As Decimal, MinTick As Decimal) As Decimal
            If MinTick <= 0 Then Return Price
            Return Math.Round(Price / MinTick) * MinTick
        End Function

        Public Function IntraDayStartTime(d As DateTime) As DateTime
            Return d.Date.Add(SessionStart)
        End Function

        Public Function IntraDayEndTime(d As DateTime) As DateTime
            Return d.Date.Add(SessionEnd)
        End Function

        ''' <summary>Today's session start (the date of TimeEST).</summary>
        Public Function IntraDayStartTime() As DateTime
            Return IntraDayStartTime(TimeEST)
        End Function

        ''' <summary>Today's session end (the date of TimeEST).</summary>
        Public Function IntraDayEndTime() As DateTime
            Return IntraDayEndTime(TimeEST)
        End Function

        Public Function GetConvertedToIntraDayStartTime(d As DateTime) As DateTime
            Return IntraDayStartTime(d)
        End Function

        Public Function GetConvertedToIntraDayEndTime(d As DateTime) As DateTime
            Return IntraDayEndTime(d)
        End Function

        ''' <summary>The trading day before d (skipping Saturday and Sunday when asked).</summary>
        Public Function GetPreviousTradingDay(d As DateTime, AvoidWeekends As Boolean) As DateTime
            Return GetPreviousTradingDay(d, 1, AvoidWeekends)
        End Function

        Public Function GetPreviousTradingDay(d As DateTime, DaysBack As Integer, AvoidWeekends As Boolean) As DateTime
            Dim r = d
            For i = 1 To Math.Max(DaysBack, 0)
                r = r.AddDays(-1)
                Do While AvoidWeekends AndAlso IsWeekend(r)
                    r = r.AddDays(-1)
                Loop
            Next
            Return r
        End Function

        Public Function GetFirstDayOfMonth() As DateTime
            Return GetFirstDayOfMonth(Now)
        End Function

        Public Function GetFirstDayOfMonth(d As DateTime) As DateTime
            Return New DateTime(d.Year, d.Month, 1)
        End Function

        ''' <summary>The Nth given weekday of the month that starts at or contains d (third Friday: N = 3).</summary>
        Public Function GetXWeekDayInMonth(d As DateTime, Day As DayOfWeek, N As Integer) As DateTime
            Dim first = GetFirstDayOfMonth(d)
            Dim offset = (CInt(Day) - CInt(first.DayOfWeek) + 7) Mod 7
            Return first.AddDays(offset + 7 * (N - 1))
        End Function

        ''' <summary>The first given weekday on or after d (today when omitted).</summary>
        Public Function GetXDayInWeek(Day As DayOfWeek) As DateTime
            Return GetXDayInWeek(Now.Date, Day)
        End Function

        Public Function GetXDayInWeek(d As DateTime, Day As DayOfWeek) As DateTime
            Return d.AddDays((CInt(Day) - CInt(d.DayOfWeek) + 7) Mod 7)
        End Function

        ''' <summary>d rounded down to the start of its bar of the given minutes.</summary>
        Public Function GetIntervalSnapPointByMinute(d As DateTime, Minutes As Integer) As DateTime
            If Minutes <= 0 Then Return d
            Dim m = CInt(Math.Floor(d.TimeOfDay.TotalMinutes / Minutes)) * Minutes
            Return d.Date.AddMinutes(m)
        End Function

    End Module

End Namespace
