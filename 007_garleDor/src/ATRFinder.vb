' Emits a signal at each candle position where one candle's true range, measured a set number of
' candles back, sits above or below a multiple of the average true range of a selected window of
' candles. ATRFinderInput holds the settings and clamps the offset, window size, shift and factor
' to zero or more. ATRFinder.GetData validates the input, loads OHLC data through it, and walks
' the series once, comparing the two ranges at each position. Matching positions are collected
' into a SignalOutput, which is passed to Process before being returned.
Imports garleDor.Enums
Imports garleDor.Data
Imports garleDor.Addin
Imports garleDor.Interfaces
<Serializable>
Public NotInheritable Class ATRFinderInput
    Inherits LocalSignalInputBase
    Implements IHistoricalDataWindowSelection

    <ComponentModel.DataAnnotations.Display(Description:="Specifies the type of signal to emit when ATR metrics are met")>
    Public Property Signals As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.BUY

    <ComponentModel.DataAnnotations.DisplayAttribute(Name:="Target Candle Index", Description:="Specifies the candle to consider above or below the targeted ATR. 0 denotes current candle. A value of 1 denotes 1 candle previous to current candle. Zero denotes current candle.")>
    <Attributes.FormSeparator("Target Candle")>
    Public Property Target_Candle_Offset As Integer
        Get
            Return Me._Target_Candle_Offset
        End Get
        Set(value As Integer)
            ' Negative offsets are clamped to zero, so n - offset in GetData never points past the
            ' loop's current position.
            If (value < 0) Then
                value = 0
            End If
            Me._Target_Candle_Offset = value
        End Set
    End Property
    <ComponentModel.DataAnnotations.DisplayAttribute(Description:="Determines how the ATR is calculated.")>
    Public Property Target_Candle_True_Range_Type As HistoricalDataPoint.EnumTrueRangeType = HistoricalDataPoint.EnumTrueRangeType.Peaks

    <ComponentModel.DataAnnotations.DisplayAttribute(Description:="Specifies the level to consider above or below the targeted ATR.")>
    Public Property Level As DataHelper.EnumLevelAboveBelowType
    <ComponentModel.DataAnnotations.DisplayAttribute(Name:="Target Candle factor", Description:="Factor is multiplied by the target candle's ATR to determine if it meets a specific ATR criteria. For example, a value of 1.75 means if the current candle's size is greater than 175% of the selected set of candles' ATR value.")>
    Public Property Factor As Decimal
        Get
            Return Me._Factor
        End Get
        Set(value As Decimal)
            ' Negative factors become zero. With the field's starting value of 1, the comparison
            ' uses the unscaled average.
            If (value < 0) Then
                value = 0
            End If
            Me._Factor = value
        End Set
    End Property

    <ComponentModel.DataAnnotations.DisplayAttribute(Description:="Specifies ending position of historical candle selection. Zero denotes select all candles to calculate ATR.")>
    <Attributes.FormSeparator("ATR Sizing & Selection")>
    Public Property Selection_Window_Size As Integer Implements IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return Me._Selection_Size
        End Get
        Set(value As Integer)
            ' Zero means no window. GetData then ignores Selection_Shift both when working out the
            ' minimum data needed and when choosing the last position examined.
            If (value < 0) Then
                value = 0
            End If
            Me._Selection_Size = value
        End Set
    End Property

    Public Property Selection_Shift As Integer Implements IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return Me._Selection_Shift
        End Get
        Set(value As Integer)
            ' The shift is honoured only when Selection_Window_Size is above zero. It pulls the
            ' last examined position back by this many candles; for example, 100 candles with
            ' shift 2 stop at index 97.
            If (value < 0) Then
                value = 0
            End If
            Me._Selection_Shift = value
        End Set
    End Property

    <ComponentModel.DataAnnotations.DisplayAttribute(Description:="Determines how the ATR is calculated.")>
    <Attributes.FormSeparator("ATR Details")>
    Public Property True_Range_Type As HistoricalDataPoint.EnumTrueRangeType = HistoricalDataPoint.EnumTrueRangeType.Peaks
    <ComponentModel.DataAnnotations.Display(Name:="Calculation Method", Description:="Specifies the method used to calculate the value.")>
    Public Property AverageType As EnumMathAverageType
    <ComponentModel.DataAnnotations.Display(Description:="Include current candle when calculating ATR. Suggested value is false as including an incomplete candle would skew ATR calculation.")>
    Public Property Include_Current_Candle As Boolean

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The short tags map in order to level, offset, window size, shift, true range type,
            ' average type and factor, so f carries Selection_Shift and t carries Factor. Trim
            ' drops the trailing space left by the format string.
            Return (Me.Symbol & String.Format(" l({0}) o({1}) z({2})  f({3})  r({4}) a({5}) t({6}) ", DataHelper.EnumToTitle(Me.Level), Me.Target_Candle_Offset, Me.Selection_Window_Size, Me.Selection_Shift, DataHelper.EnumToTitle(Me.True_Range_Type), DataHelper.EnumToTitle(Me.AverageType), Me.Factor)).Trim
        End Get
    End Property

    Private _Selection_Shift As Integer

    Private _Selection_Size As Integer = 0

    Private _Factor As Decimal = 1

    Private _Target_Candle_Offset As Integer

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function


End Class
<Serializable>
Public NotInheritable Class ATRFinder
    Inherits LocalSignalBase

    ''' <summary>
    ''' Builds a new AddinClassInfo on every read, registering this class as a signal add-in with
    ''' its title and description.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim aci As New AddinClassInfo
            With aci
                .Title = "[i] Average True Range Finder"
                .Description = "Compares the Average True Range of current candle against a selected set of candles to determine signal."
                .UniqueGUID = "5EDB4FAD-3500-4484-9C35-2E566541370F"
                .AddinType = AddinClassInfoBase.EnumAddinType.Signal
                .Released = New Date(2017, 1, 25)
                .Version = "3.0.0.0"
                .QuickInfoURL = "http://www.help-portal.example/DataWarehouse/Help/Manual/05_Working_With_Product/_Strategies/Strategy_Reference/Signals/20_ATR_Finder.htm"

            End With
            Return aci
        End Get
    End Property

    ''' <summary>
    ''' Returns only errors when the input is invalid or there are too few candles. Otherwise it
    ''' returns one item per matching position, stamped with the candle at position n, while the
    ''' range being tested belongs to the candle Target_Candle_Offset back from n.
    ''' </summary>
    Public Function GetData(e As ATRFinderInput) As SignalOutput
        Dim sCur = New SignalOutput
        If Not e.IsValid Then
            sCur.Errors.Clear()
            ' A missing symbol gets its own message ahead of the input's errors. The generic
            ' "Check input" is added only when nothing else explains the failure.
            If e.Symbol = Nothing Then
                sCur.Errors.Add("Please add symbol")
            End If
            sCur.Errors.Add(e.Errors)
            If Not sCur.Errors.HasErrors Then sCur.Errors.Add("Check input")
            Return sCur
        End If
        Dim data = e.garleDor.Data.OHLC(e)
        Dim count = data.Data.Count

        ' Two plus the offset guarantees that the tested candle and the candle before it both
        ' exist at the first loop position: n starts at minStartingPosition - 1 >= offset + 1, so
        ' n - offset - 1 >= 0.
        Dim minFCBC As Integer = 2 + e.Target_Candle_Offset 'required first candles back count
        Dim minSCBC As Integer = If(e.Selection_Window_Size > 0, e.Selection_Window_Size + e.Selection_Shift, 0) 'required second candles back count
        ' Worked example: offset 1, window 10 and shift 2 give minFCBC 3, minSCBC 12 and
        ' minStartingPosition max(3, 13) = 13, so at least 13 candles are required.
        Dim minStartingPosition = Math.Max(minFCBC, minSCBC + e.Target_Candle_Offset)
        If count >= minStartingPosition Then
            Dim candle As HistoricalDataPoint
            Dim atr As IEnumerable(Of Double)
            Dim targetATR As Decimal
            Dim targetCandleATR As Decimal
            Dim needsShift As Boolean = e.Selection_Window_Size > 0
            Dim loopingStartPosition As Integer = data.Data.Count - 1 'default start position
            Dim loopingEndPosition = minStartingPosition - 1

            ' Continuing the example with 50 candles, the loop runs n from 12 to 49 - 2 = 47,
            ' testing candles 11 through 46.
            If needsShift Then
                loopingStartPosition -= e.Selection_Shift
            End If

            For n As Integer = loopingEndPosition To loopingStartPosition
                ' ElementAtOrDefault yields Nothing outside the series instead of throwing, and
                ' such positions are skipped.
                candle = data.Data.ElementAtOrDefault(n - e.Target_Candle_Offset)
                If Not candle Is Nothing Then
                    ' The ATR sample comes from the selection ending at position n, not at the
                    ' tested candle, so the offset moves only the candle being measured.
                    atr = DataHelper.GetATRValues(e.True_Range_Type, DataHelper.GetSelectionData(e, data, n), e.Include_Current_Candle)
                    targetATR = CType(DataHelper.CalcAverage(atr, e.AverageType) * e.Factor, Decimal)
                    ' The tested candle's true range is taken against the candle immediately
                    ' before it, using Target_Candle_True_Range_Type, which is independent of
                    ' True_Range_Type.
                    targetCandleATR = candle.GetTrueRange(data.Data.ElementAtOrDefault(n - (e.Target_Candle_Offset + 1)), e.Target_Candle_True_Range_Type)

                    ' The scaled average is passed first and the candle's range second, and Level
                    ' selects the kind of comparison.
                    If DataHelper.IsABoveOrBelow(e.Level, targetATR, targetCandleATR) = True Then
                        sCur.Data.Add(New SignalOutputItem(data.Data.ElementAtOrDefault(n), e.Signals))
                    End If
                End If
            Next
            ' Process is called once every candidate has been collected, even when nothing
            ' matched.
            Process(sCur, e)
        Else
            sCur.Errors.Add("Data not ready!")
        End If
        Return sCur
    End Function
End Class
