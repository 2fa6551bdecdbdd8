''' <summary>
''' Produces buy and sell signals by comparing a technical series on the current-side symbol with
''' one on the past-side symbol, shifted back by Look_Back bars. GetData loads price bars and
''' fetches the first output series of each chosen source. When the two sources differ, it rescales
''' both onto one high-low range, then hands them to CompareValues. CompareValues walks the current
''' series and emits a buy when the shifted past value is lower and a sell when it is higher. The
''' result then goes through Process with the same input.
''' </summary>
<Serializable>
Public NotInheritable Class CompareTechnicals
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo() As Addin.AddinClassInfo
        Get
            Dim t As New Addin.AddinClassInfo With {
                .Title = "[i] Compare Technicals",
                .Description = "Compares technical values of similar or dissimilar historical data. Signals buy when past value is less than current or sell when past value is more."}
            t.UniqueGUID = "f5270253-f31d-4776-a898-129807cb3b69"
            t.AddinType = Addin.AddinClassInfo.EnumAddinType.Strategy
            t.QuickInfoURL = "http://www.garledor.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/Signals/20_Compare_Technicals.htm"
            Return t
        End Get
    End Property

    Public Function GetData(ByVal e As CompareTechnicalsInput) As Addin.SignalOutput
        Dim o As New Addin.SignalOutput
        ' An invalid input returns at once with only its own errors; if it recorded none, a
        ' generic message is added so the caller still sees a failure.
        If e.IsValid = False Then
            o.Errors.Clear()
            o.Errors.Add(e.Errors)
            If o.Errors.HasErrors = False Then o.Errors.Add("Check input")
            Return o
        End If

        Dim cloneCurrent As CompareTechnicalsInput = e.Copy
        Dim clonePast As CompareTechnicalsInput = e.Copy
        cloneCurrent.ConnectFrom(e)
        clonePast.ConnectFrom(e)
        ' An empty or Nothing symbol on either side falls back to e.Symbol, because VB string
        ' comparison with Nothing also matches the empty string.
        cloneCurrent.Symbol = If(e.Current_Data_Symbol = Nothing, e.Symbol, e.Current_Data_Symbol)
        clonePast.Symbol = If(e.Past_Data_Symbol = Nothing, e.Symbol, e.Past_Data_Symbol)

        ' Bars for e's own symbol only supply the highest high and lowest low used for scaling;
        ' bars for the current-side symbol later give each signal its price.
        Dim Current = e.garleDor.Data.OHLC(e)
        Dim PastData = e.garleDor.Data.OHLC(clonePast)
        Dim FlagData = e.garleDor.Data.OHLC(cloneCurrent)
        Dim pastCnt = PastData.Data.Count()

        If FlagData.Data.Count() > 0 AndAlso pastCnt > 0 AndAlso Current.Data.Count() > 0 Then
            ' The past series needs more bars than Look_Back; otherwise the empty output is
            ' returned with no error and Process is skipped.
            If pastCnt > e.Look_Back Then
                Dim Hh As Decimal = Current.Data.Max(Function(p) p.High)
                Dim Ll As Decimal = Current.Data.Min(Function(p) p.Low)

                Dim pastTechnicalData = DataHelper.GetDataFromAddin(clonePast, e.Past_Data_Period, e.Past_Data_Source)
                Dim currentTechnicalData = DataHelper.GetDataFromAddin(cloneCurrent, e.Current_Data_Period, e.Current_Data_Source)
                ' Only the first output series of each source is used; if either is empty, o stays
                ' empty but still goes through Process.
                If (pastTechnicalData.Data.Count > 0 AndAlso currentTechnicalData.Data.Count > 0) AndAlso
                    (pastTechnicalData.Data(0).Data.Count > 0 AndAlso currentTechnicalData.Data(0).Data.Count > 0) Then
                    ' Different sources may sit on unrelated scales, so both are mapped onto the
                    ' same range first; any method outside the two listed leaves them unscaled, as
                    ' do matching sources.
                    If e.Past_Data_Source <> e.Current_Data_Source Then
                        Select Case e.Compare_Unrelated_Method
                            Case CompareTechnicalsInput.EnumUnrelatedMethod.Use_Percentages
                                DataHelper.NormalizeDataValuesToHighLowPCT(pastTechnicalData.Data(0), Hh, Ll)
                                DataHelper.NormalizeDataValuesToHighLowPCT(currentTechnicalData.Data(0), Hh, Ll)
                            Case CompareTechnicalsInput.EnumUnrelatedMethod.Use_Range_Bound_Real_Numbers
                                DataHelper.NormalizeDataValuesToFixedReal(pastTechnicalData.Data(0), Hh, Ll)
                                DataHelper.NormalizeDataValuesToFixedReal(currentTechnicalData.Data(0), Hh, Ll)
                            Case Else
                        End Select
                    End If
                    o = CompareValues(pastTechnicalData.Data(0).Data.ToList, e.Look_Back, currentTechnicalData.Data(0).Data.ToList, e, FlagData.Data.ToList)
                End If
                Process(o, e)
            End If
        Else
            o.Errors.Add("Data not ready!")
        End If

        Return o
    End Function

    ''' <summary>
    ''' Returns no signals when the current series has fewer than two points; an exception on one
    ''' bar is caught and only that bar is skipped.
    ''' </summary>
    Private Function CompareValues(pastData As List(Of Addin.TechnicalOutputItem), Look_Back As Integer, compareTo As List(Of Addin.TechnicalOutputItem), e As CompareTechnicalsInput, flagData As List(Of Data.HistoricalDataPoint)) As Addin.SignalOutput
        Dim o As New Addin.SignalOutput
        If compareTo.Count < 2 Then Return o

        Dim BarDate As Date
        Dim flagValue As Decimal
        Dim point As Addin.TechnicalOutputItem
        Dim bullbear As DataHelper.BullBearBehavior3Options = DataHelper.BullBearBehavior3Options.Neutral

        For Each d In compareTo
            BarDate = d.Date
            Try
                ' Look_Back counts positions in the past list, not dates: with Look_Back 3 and the
                ' same-date past item at index 5, index 2 is compared; at index 1 the target is
                ' -2, so no signal. With Look_Back 0 the same-date value is used.
                point = pastData.FirstOrDefault(Function(d2) d2 IsNot Nothing AndAlso Abstracts.CommonShared.IsSameDateTime(d2.Date, BarDate))
                If point IsNot Nothing AndAlso Look_Back > 0 Then
                    Dim p As Integer = pastData.IndexOf(point) - Look_Back
                    If p < 0 Then
                        point = Nothing
                    Else
                        point = pastData.Item(p)
                    End If
                End If

                ' A bar signals only if the current-side price data has a bar at the same time;
                ' its low prices a buy and its high a sell.
                Dim time As Data.HistoricalDataPoint = flagData.FirstOrDefault(Function(d2) d2 IsNot Nothing AndAlso Abstracts.CommonShared.IsSameDateTime(d2.Date, BarDate))

                If point IsNot Nothing AndAlso time IsNot Nothing Then
                    flagValue = d.Value
                    bullbear = DataHelper.BullBearBehavior3Options.Neutral

                    ' Equal values stay Neutral and give no signal.
                    If point.Value < flagValue Then bullbear = DataHelper.BullBearBehavior3Options.Bullish
                    If point.Value > flagValue Then bullbear = DataHelper.BullBearBehavior3Options.Bearish

                    Select Case bullbear
                        Case DataHelper.BullBearBehavior3Options.Bullish
                            o.Data.Add(New Addin.SignalOutputItem(time.Low, d.Date, Addin.SignalOutputItem.EnumSignalType.Buy))
                            Continue For
                        Case DataHelper.BullBearBehavior3Options.Bearish
                            o.Data.Add(New Addin.SignalOutputItem(time.High, d.Date, Addin.SignalOutputItem.EnumSignalType.Sell))
                            Continue For
                        Case Else
                            Continue For
                    End Select
                End If
            Catch ex As Exception
                Continue For
            End Try
        Next
        Return o
    End Function

End Class
