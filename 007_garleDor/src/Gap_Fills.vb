' Detects opening price gaps from the live quote and emits signals when later candles move back
' through the previous close, which fills the gap. GapFillsInput holds the settings and GetData
' reads them. GetData first validates the input, then loads the OHLC chain and the quote. It
' checks the gap size against the optional minimum and maximum, then records the gap direction on
' the input itself. It then scans each adjacent pair of candles for a cross through the previous
' close. The filled result is handed to Process before it is returned.
Imports garleDor.Addin
Imports garleDor.Data
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Enums

<Serializable()> Public NotInheritable Class GapFillsInput : Inherits LocalSignalInputBase

    ''' <summary>
    ''' GetData sets this value from the sign of the quote's opening gap, so callers have no need to
    ''' choose it.
    ''' </summary>
    Public Enum EnumGapType
        No_Gap = 0
        Opens_High = 1
        Opens_Low = 2
    End Enum

    Sub New()
        MyBase.New()

    End Sub

    <Display(Description:="Specifies the method used to determine how a range based signal is derived.")> Public Property Signal_Method As DataHelper.EnumSignalMethod = DataHelper.EnumSignalMethod.Crossing_Above_or_Below
    ''' <summary>
    ''' This is Friend and GetData overwrites it on every call, so any value assigned beforehand has
    ''' no effect on the result.
    ''' </summary>
    <Display(Description:="Specifies the type of gap to indentify.")> Friend Property Gap_Type As EnumGapType = GapFillsInput.EnumGapType.No_Gap
    <Display(Description:="Specifies the unit of measure used to determine the gap size.")> Public Property Unit As EnumAmountUnit = EnumAmountUnit.Monetary_Value

    Private _Minimum As Integer = 0
    <Display(Description:="The minimum value used to determine if the Gap is large enough to be considered actionable by the 'Unit' setting. Minimum value is 0. Zero denotes no minimum. ")> Public Property Minimum As Integer

        Get
            Return _Minimum
        End Get

        Set(value As Integer)

            ' Negative values are stored as 0, which means no lower bound. A positive value is
            ' read as money or as a percent of the previous close, depending on Unit.
            If value < 0 Then value = 0

            _Minimum = value

        End Set

    End Property

    Private _Maximum As Integer = 0
    <Display(Description:="The maximum value used to determine if the Gap is small enough to be considered actionable by the 'Unit' setting. Minimum value is 0. Zero denotes no maximum. ")> Public Property Maximum As Integer

        Get
            Return _Maximum
        End Get

        Set(value As Integer)

            ' This is clamped the same way as Minimum. With both Minimum and Maximum at 0, every
            ' gap size passes the size filters.
            If value < 0 Then value = 0

            _Maximum = value

        End Set

    End Property

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' For symbol ABC with Minimum 2, Maximum 0 and Unit Percent_Size, this gives "ABC N(2)
            ' X(0) U(Percent Size)".
            Return (MyBase.Symbol & String.Format(" N({0})  X({1}) U({2})", Me.Minimum, Me.Maximum, Me.Unit.ToString.Replace("_", " "))).Trim
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean

        Return True

    End Function

End Class

<Serializable> Public NotInheritable Class GapFills : Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get

            Return New AddinClassInfo With {
                .Title = "[i] Gap Fill", .Description = "Signals buy or sell based on previous day / opening price gaps fills and other related criteria",
                .UniqueGUID = "BC5F2A9E-9DEB-488B-BBC8-04C66923B06D", .AddinType = AddinClassInfo.EnumAddinType.Signal_Strategy,
                .Released = #07/12/2013#,
                .QuickInfoURL = "http://docs.example/manual/signals/20_Gap_Fill.htm"
            }

        End Get
    End Property

    Public Function GetData(ByVal e As GapFillsInput) As SignalOutput

        Dim Results As New SignalOutput

        ' Invalid input returns only errors. The fallback message makes sure the caller always
        ' sees at least one error.
        If Not e.IsValid() Then

            Results.Errors.Clear()
            Results.Errors.Add(e.Errors)
            If Not Results.Errors.HasErrors Then Results.Errors.Add("Check input")

            Return Results

        End If

        Dim DataChain As HistoricalDataPointChain = MyBase.AddinConnection.Data.OHLC(e)
        Dim Quote = MyBase.AddinConnection.Data.Quote(e.Symbol)

        ' If there are no candles or the quote is not ready, only an error is returned and Process
        ' is skipped.
        If DataChain.Data.Count > 0 AndAlso Quote.IsDataReady Then


            ' At least two candles are needed because each one is compared with the one before it.
            ' A gap outside the size range leaves Results empty, but Process still runs.
            If DataChain.Data.Count > 1 AndAlso Me.MinimumResultFilter(e, Quote) And Me.MaximumResultFilter(e, Quote) Then

                ' Select Case True runs the first case whose condition holds. A zero gap marks
                ' No_Gap, and no signals follow.
                Select Case True

                    Case Quote.OpeningGap = 0

                        e.Gap_Type = GapFillsInput.EnumGapType.No_Gap

                    Case Quote.OpeningGap > 0

                        e.Gap_Type = GapFillsInput.EnumGapType.Opens_High

                    Case Quote.OpeningGap < 0

                        e.Gap_Type = GapFillsInput.EnumGapType.Opens_Low

                End Select

                If Not e.Gap_Type = GapFillsInput.EnumGapType.No_Gap Then

                    Dim Crosses As Boolean
                    Dim Current As HistoricalDataPoint
                    Dim Previous As HistoricalDataPoint
                    ' The previous close is the fill level, and every candle pair is tested
                    ' against it.
                    Dim prevClose As Decimal = Quote.prevClose

                    For I As Integer = 1 To DataChain.Data.Count - 1

                        Current = DataChain.Data(I)
                        Previous = DataChain.Data(I - 1)
                        Crosses = False

                        Select Case e.Gap_Type

                            Case GapFillsInput.EnumGapType.Opens_High

                                Select Case e.Signal_Method

                                    Case DataHelper.EnumSignalMethod.Crossing_Above_or_Below

                                        ' An upward gap fills when price comes back down to the
                                        ' previous close. For example, with prevClose 100 and an
                                        ' open of 103, a candle closing at 99.5 sells under
                                        ' Trading_Above_Or_Below. Crossing_Above_or_Below instead
                                        ' asks DataHelper whether the previous and current candles
                                        ' straddle 100.
                                        Crosses = DataHelper.CrossesBelow(Previous, Current, prevClose)

                                    Case DataHelper.EnumSignalMethod.Trading_Above_Or_Below

                                        Crosses = Current.Close < prevClose

                                End Select

                                If Crosses Then

                                    ' Inserting at index 0 leaves the signals in reverse chain
                                    ' order. Sells are priced at the candle's High.
                                    Results.Data.Insert(0, New SignalOutputItem(field:=Current.High, [Date]:=Current.Date, Signal:=SignalOutputItem.EnumSignalType.Sell))

                                End If

                            Case GapFillsInput.EnumGapType.Opens_Low

                                Select Case e.Signal_Method

                                    Case DataHelper.EnumSignalMethod.Crossing_Above_or_Below

                                        ' This mirrors the upward case: a downward gap fills when
                                        ' price climbs back up to the previous close.
                                        Crosses = DataHelper.CrossesAbove(Previous, Current, prevClose)

                                    Case DataHelper.EnumSignalMethod.Trading_Above_Or_Below

                                        Crosses = Current.Close > prevClose

                                End Select


                                If Crosses Then

                                    ' Buys are priced at the candle's Low and are also inserted at
                                    ' the front.
                                    Results.Data.Insert(0, New SignalOutputItem(field:=Current.Low, [Date]:=Current.Date, Signal:=SignalOutputItem.EnumSignalType.Buy))

                                End If

                        End Select

                    Next

                End If

            End If

            Me.Process(Results, e)

        Else

            Results.Errors.Add("Data not ready!")

        End If

        Return Results

    End Function

    ''' <summary>
    ''' This returns True when no minimum is set. Otherwise it compares the absolute gap with the
    ''' threshold. For example, with Minimum 2 as Percent_Size and prevClose 50, the threshold is
    ''' 0.02 × 50 = 1, so a gap of -1.5 passes.
    ''' </summary>
    Private Function MinimumResultFilter(A As GapFillsInput, B As Abstracts.Quote) As Boolean

        If A.Minimum = 0 Then Return True

        Select Case A.Unit

            Case EnumAmountUnit.Monetary_Value

                Return Math.Abs(B.OpeningGap) >= A.Minimum

            Case EnumAmountUnit.Percent_Size

                Return Math.Abs(B.OpeningGap) >= (A.Minimum / 100) * B.prevClose

        End Select

        ' Any Unit other than the two handled above fails the filter.
        Return False

    End Function

    ''' <summary>
    ''' This mirrors MinimumResultFilter, using &lt;= against Maximum. A Maximum of 0 disables it.
    ''' </summary>
    Private Function MaximumResultFilter(A As GapFillsInput, B As Abstracts.Quote) As Boolean

        If A.Maximum = 0 Then Return True

        Select Case A.Unit

            Case EnumAmountUnit.Monetary_Value

                Return Math.Abs(B.OpeningGap) <= A.Maximum

            Case EnumAmountUnit.Percent_Size

                Return Math.Abs(B.OpeningGap) <= (A.Maximum / 100) * B.prevClose

        End Select

        Return False

    End Function

End Class
