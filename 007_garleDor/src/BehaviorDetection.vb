' Flags candles where recent price movement across a sliding window speeds up or slows down in a
' chosen direction. BehaviorDetectionInput carries the price points, direction, motion type,
' window size and shift. GetData slides a window ending at each eligible candle, asks GetBehavior
' whether that window matches, and adds a signal stamped with the window's last candle.
' GetBehavior turns consecutive candles into price differences, requires the last two differences
' to point the configured way, then fits a regression over them and reads its slope; GetBehavior2
' applies the same test to distances from a window extreme.
Imports garleDor.Data
Imports garleDor.Addin
Imports garleDor.Abstracts
Imports garleDor.Interfaces
<Serializable>
Public NotInheritable Class BehaviorDetectionInput
    Inherits LocalSignalInputBase
    Implements IHistoricalDataWindowSelection

    <Attributes.HideFormMemberAttribute()>
    Public Overrides Property Include As SignalOutputItem.BuySellInclusionFilter

    ''' <summary>
    ''' GetBehavior reads Velocity_Current from each candle and Velocity_Previous from the candle
    ''' before it, and their difference forms one velocity sample.
    ''' </summary>
    Public Property Velocity_Current As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Close
    Public Property Velocity_Previous As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Close

    <ComponentModel.DataAnnotations.DisplayAttribute(Description:="Converts all data points to positive and focuses on the size of the move and not the direction.")>
    Public Property Enforce_Absolute_Math As Boolean
    <ComponentModel.DataAnnotations.Display(Description:="Specifies the type of signal to emit when conditions are met.")>
    Public Property Signals As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.BUY
    <ComponentModel.DataAnnotations.Display(Description:="Specifies which type of motion will be observed.")>
    Public Property Motion As EnumBehaviorDetectionType = EnumBehaviorDetectionType.Deceleration
    <ComponentModel.DataAnnotations.Display(Description:="Specifies which direction will be observed.")>
    Public Property Direction As DataHelper.EnumDirection_3_Choices = DataHelper.EnumDirection_3_Choices.DOWN
    <Attributes.FormSeparatorAttribute("Selection")>
    <ComponentModel.DataAnnotations.Display(Description:="Specifies number of price points uses to detect behavior. Minimum 3.")>
    Public Property Selection_Window_Size As Integer Implements IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return Me._Selection_Size
        End Get
        Set(value As Integer)
            ' Sizes below three are stored as zero rather than raised to three; the field starts
            ' at 3, the fewest candles that give GetBehavior the two differences it compares.
            If (value < 3) Then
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
            If (value < 0) Then
                value = 0
            End If
            Me._Selection_Shift = value
        End Set
    End Property

    Private _Selection_Size As Integer = 3

    Private _Selection_Shift As Integer

    Public Enum EnumBehaviorDetectionType
        Deceleration = 0
        Acceleration = 1

    End Enum
End Class
<Serializable>
Public NotInheritable Class BehaviorDetection
    Inherits LocalSignalBase


    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim aci As New AddinClassInfo
            With aci
                .Title = "[i] Behavior Detection"
                .Description = "Locates behavior of stock and tick data."
                .UniqueGUID = "A2DF5DE9-3ADE-4004-8605-258354FB0AD0"
                .AddinType = AddinClassInfoBase.EnumAddinType.Signal
            End With
            Return aci
        End Get
    End Property

    Public Function GetData(h As HistoricalDataPointChain, e As BehaviorDetectionInput) As SignalOutput
        Dim result As New SignalOutput
        If Not e.IsValid Then
            result.Errors.Clear()
            result.Errors.Add(e.Errors)
            If Not result.Errors.HasErrors Then result.Errors.Add("Check input")
            Return result
        End If
        ' Requires strictly more candles than window plus shift, so the first examined index m
        ' exists. For example, window 3 and shift 1 with 10 candles checks i = 4 through 9.
        If h.Data.Count > e.Selection_Window_Size + e.Selection_Shift Then

            Dim n = h.Data.Count - 1
            Dim m = e.Selection_Window_Size + e.Selection_Shift

            Dim c As HistoricalDataPoint
            For i = m To n

                ' Each window comes from GetSelectionData for position i, and a match is stamped
                ' on candle i.
                If GetBehavior(e, DataHelper.GetSelectionData(e, h, i)) Then
                    c = h.Data.ElementAtOrDefault(i)
                    result.Data.Add(New SignalOutputItem(c, e.Signals))
                End If
            Next
        Else
            result.Errors.Add("Data not quite ready.")

        End If

        Return result
    End Function

    Public Function GetData(e As BehaviorDetectionInput) As SignalOutput
        ' Loads OHLC data through the input and delegates to the overload that takes an explicit
        ' chain.
        Return GetData(e.garleDor.Data.OHLC(e), e)
    End Function

    ''' <summary>
    ''' Needs at least three candles in h. With fewer, points holds under two entries and reading
    ''' the second-to-last difference fails.
    ''' </summary>
    Public Function GetBehavior(e As BehaviorDetectionInput, h As IEnumerable(Of HistoricalDataPoint)) As Boolean
        Dim result, output As Boolean
        Dim points = New List(Of Tuple(Of Double, Double))
        For n = 1 To h.Count - 1
            ' Each sample pairs the price change from the previous candle with the current
            ' candle's date ticks, using positional indexing on the enumerable.
            points.Add(New Tuple(Of Double, Double)(CType(h(n).GetPricePointValue(e.Velocity_Current) - h(n - 1).GetPricePointValue(e.Velocity_Previous), Double), h(n).Date.Ticks))
        Next
        Dim first = points.Last.Item1
        Dim second = points.Item(points.Count - 2).Item1
        ' Worked example with closes 10, 12, 13, 13.5: the differences are 2, 1, 0.5, so first =
        ' 0.5 and second = 1. Because first < second, the value cast from 1 results; a larger
        ' latest step gives the value cast from 0, and equal steps give NEITHER.
        Dim current As DataHelper.EnumDirection_3_Choices = CType(If(first < second, 1, 0), DataHelper.EnumDirection_3_Choices)
        If second = first Then current = DataHelper.EnumDirection_3_Choices.NEITHER
        ' A window whose latest step does not match Direction is rejected before any regression is
        ' fitted.
        If e.Direction <> current Then result = False : Return result
        ' Absolute values are taken only after the direction check, so the check still sees signed
        ' differences while the regression sees sizes only.
        If e.Enforce_Absolute_Math Then points = points.Select(Function(i) New Tuple(Of Double, Double)(Math.Abs(i.Item1), i.Item2)).ToList
        Dim SRR As SimpleRegressionResult = DataHelper.SimpleRegressionFit(points)
        ' Deceleration is reported when the fitted slope points down and Acceleration when it
        ' points up. Any other motion leaves output False.
        Select Case e.Motion
            Case BehaviorDetectionInput.EnumBehaviorDetectionType.Deceleration
                output = SRR.SlopeIsDown
            Case BehaviorDetectionInput.EnumBehaviorDetectionType.Acceleration
                output = SRR.SlopeIsUp
        End Select

        Return output
    End Function

    ''' <summary>
    ''' Measures each candle's price against an extreme of the window rather than against the
    ''' previous candle, then applies the same last-two-points direction check and slope test as
    ''' GetBehavior.
    ''' </summary>
    Public Function GetBehavior2(e As BehaviorDetectionInput, h As IEnumerable(Of HistoricalDataPoint)) As Boolean
        Dim result, output As Boolean
        Dim points = New List(Of Tuple(Of Double, Double))
        Dim n = h.Count - 1
        Dim price As Double
        ' DOWN with Acceleration, or UP with Deceleration, uses the window maximum. DOWN with
        ' Deceleration, or UP with Acceleration, uses the window minimum.
        Select Case e.Direction
            Case DataHelper.EnumDirection_3_Choices.DOWN
                Select Case e.Motion
                    Case BehaviorDetectionInput.EnumBehaviorDetectionType.Acceleration
                        price = h.Max(Function(p) p.GetPricePointValue(e.Velocity_Current))
                    Case BehaviorDetectionInput.EnumBehaviorDetectionType.Deceleration
                        price = h.Min(Function(p) p.GetPricePointValue(e.Velocity_Current))
                End Select
            Case DataHelper.EnumDirection_3_Choices.UP
                Select Case e.Motion
                    Case BehaviorDetectionInput.EnumBehaviorDetectionType.Acceleration
                        price = h.Min(Function(p) p.GetPricePointValue(e.Velocity_Current))
                    Case BehaviorDetectionInput.EnumBehaviorDetectionType.Deceleration
                        price = h.Max(Function(p) p.GetPricePointValue(e.Velocity_Current))
                End Select
        End Select
        ' For DOWN the distance is price minus the extreme; for UP it is the extreme minus price.
        ' Example, DOWN Deceleration with closes 10, 8, 7: the minimum is 7, giving 3, 1, 0, so
        ' the last point 0 is below 1 and the value cast from 1 results.
        For i = 0 To n
            Select Case e.Direction
                Case DataHelper.EnumDirection_3_Choices.DOWN
                    points.Add(New Tuple(Of Double, Double)(CType(h(i).GetPricePointValue(e.Velocity_Current), Double) - price, h(i).Date.Ticks))
                Case DataHelper.EnumDirection_3_Choices.UP
                    points.Add(New Tuple(Of Double, Double)(price - CType(h(i).GetPricePointValue(e.Velocity_Current), Double), h(i).Date.Ticks))
            End Select
        Next
        Dim first = points.Last.Item1
        Dim second = points.Item(points.Count - 2).Item1
        Dim current As DataHelper.EnumDirection_3_Choices = CType(If(first < second, 1, 0), DataHelper.EnumDirection_3_Choices)
        If second = first Then current = DataHelper.EnumDirection_3_Choices.NEITHER
        If e.Direction <> current Then result = False : Return result

        ' Absolute values are always applied here, regardless of Enforce_Absolute_Math.
        points = points.Select(Function(i) New Tuple(Of Double, Double)(Math.Abs(i.Item1), i.Item2)).ToList

        Dim SRR As SimpleRegressionResult = DataHelper.SimpleRegressionFit(points)
        Select Case e.Motion
            Case BehaviorDetectionInput.EnumBehaviorDetectionType.Deceleration
                output = SRR.SlopeIsDown
            Case BehaviorDetectionInput.EnumBehaviorDetectionType.Acceleration
                output = SRR.SlopeIsUp
        End Select

        Return output
    End Function


End Class
