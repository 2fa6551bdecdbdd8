''' <summary>
''' Provides ranged input for ATRAdvanced indicator
''' </summary>
<Serializable>
Public NotInheritable Class ATRAdvancedInput
    Inherits GenericTechincalInput
    Implements Interfaces.IHistoricalDataWindowSelection

    ''' <summary>
    ''' Backing field for Selection_Window_Size. Its setter turns any negative value into zero, and
    ''' GetData treats zero as "no window", which means no minimum candle count and no
    ''' Selection_Shift applied.
    ''' </summary>
    Private _Selection_Size As Integer

    ''' <summary>
    ''' Only the window size and the true range type get explicit defaults here. AverageType keeps
    ''' its enum's default value and Include_Current_Candle starts False.
    ''' </summary>
    Public Sub New()

        'Default value for this.
        _Selection_Size = 0

        'Set default average type
        Me.True_Range_Type = Data.HistoricalDataPoint.EnumTrueRangeType.Best_Of_All


    End Sub

    ''' <summary>
    ''' Overridden only to attach HideFormMember. Get and set pass straight through to the base
    ''' value, and Offset below follows the same pattern.
    ''' </summary>
    <Attributes.HideFormMember>
    Public Overrides Property Period As Integer
        Get
            Return MyBase.Period
        End Get
        Set(value As Integer)
            MyBase.Period = value
        End Set
    End Property


    <Attributes.HideFormMember>
    Public Overrides Property Offset As Decimal
        Get
            Return MyBase.Offset
        End Get
        Set(value As Decimal)
            MyBase.Offset = value
        End Set
    End Property

    <Attributes.FormSeparator("ATR Sizing & Selection")>
    <ComponentModel.DataAnnotations.Display(Description:="Specifies ending position of historical candle selection. Zero denotes select all candles to calculate ATR.")>
    Public Property Selection_Window_Size As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Selection_Size
        End Get
        Set(value As Integer)
            ' For example, a value of -3 is stored as 0.
            If value < 0 Then
                value = 0
            End If
            _Selection_Size = value
        End Set
    End Property

    ''' <summary>
    ''' Selection_Shift has no clamp. It is read only when Selection_Window_Size is above zero: it
    ''' adds to the candles required and pulls back the last candle processed.
    ''' </summary>
    Public Property Selection_Shift As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift

    <Attributes.FormSeparator("ATR Details")>
    <ComponentModel.DataAnnotations.Display(Description:="Determines how the ATR is calculated.")>
    Public Property True_Range_Type As Data.HistoricalDataPoint.EnumTrueRangeType

    <ComponentModel.DataAnnotations.Display(Name:="Calculation Method", Description:="Specifies the method used to calculate the value.")>
    Public Property AverageType As Enums.EnumMathAverageType

    <ComponentModel.DataAnnotations.Display(Description:="Include current candle when calculating ATR. Suggested value is false as including an incomplete candle would skew ATR calculation.")>
    Public Property Include_Current_Candle As Boolean

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return MyBase.SubTitle
        End Get
    End Property

    ''' <summary>
    ''' Always reports true, with no check of the other settings.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
End Class

<Serializable>
Public NotInheritable Class ATRAdvanced
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim obj_to_return As New Addin.AddinClassInfo With {.Title = "[i] ATR Advanced",
                                                               .Description = "Computes ATR using advanced mathematics."}

            obj_to_return.UniqueGUID = "2CE23415-F10E-440D-B437-63F6A283C22F"
            obj_to_return.ChartsMultipleSeries = False
            obj_to_return.ChartType = Addin.AddinClassInfo.EnumChartType.Chart_LineOnly
            obj_to_return.AddinType = Addin.AddinClassInfo.EnumAddinType.Technical

            obj_to_return.Released = #06/03/2018#
            obj_to_return.Version = "1.0.0.0"

            Return obj_to_return
        End Get
    End Property

    ''' <summary>
    ''' Validates the input, fetches the OHLC chain, and checks that enough candles exist. For each
    ''' candle it then averages the true range values from that candle's selection window, giving
    ''' one ATR point dated at the candle.
    ''' </summary>
    Public Function GetData(e As ATRAdvancedInput) As Addin.TechnicalOutput

        Dim obj_To_Return As New Addin.TechnicalOutput


        ' Errors are copied from the input. If the input reported none, "Check input" is added so
        ' an invalid request never comes back without an error.
        If e.IsValid = False Then
            obj_To_Return.Errors.Clear()
            obj_To_Return.Errors.Add(e.Errors)
            If obj_To_Return.Errors.HasErrors = False Then obj_To_Return.Errors.Add("Check input")
            Return obj_To_Return
        End If


        ' The input is cast to InputBase to reach its garleDor connection, then cast to
        ' InputIndicatorBase to request the OHLC chain it describes.
        Dim obj_hdps_Candles As Data.HistoricalDataPointChain = CType(CType(e, Addin.InputBase).garleDor, Addin.AddInConnectionBase).Data.OHLC(CType(e, Addin.InputIndicatorBase))

        Dim int_Candles As Integer = obj_hdps_Candles.Data.Count

        'This is where we automatically determine if we have enough data to calculate
        Dim int_Need_Candles As Integer = If(e.Selection_Window_Size > 0, e.Selection_Window_Size + e.Selection_Shift, 0)


        ' With a window of 20 and a shift of 5, at least 25 candles are needed. With a window of 0
        ' the requirement is 0, so even an empty chain passes and yields an "ATR" chain with no
        ' items.
        If int_Candles >= int_Need_Candles Then

            Dim bool_useSelection_Size As Boolean = e.Selection_Window_Size > 0

            Dim idx_to As Integer = obj_hdps_Candles.Data.Count - 1

            ' The shift drops the newest candles. With 100 candles and a shift of 5, idx_to is 94,
            ' so candles 95 to 99 get no point.
            If bool_useSelection_Size Then
                idx_to -= e.Selection_Shift
            End If

            obj_To_Return.Data.Add(New Addin.TechnicalDataChain("ATR"))

            ' The chain was just added as the only entry, so index 0 is always the "ATR" chain.
            Dim obj_chain As Addin.TechnicalDataChain = obj_To_Return.Data.Item(0)

            Dim obj_hdp As Data.HistoricalDataPoint
            Dim candles_to_process As IEnumerable(Of Double)


            Dim dec_Price As Decimal


            ' Every candle from the oldest up to idx_to gets its own window, because
            ' GetSelectionData receives the current index.
            For idx = 0 To idx_to

                obj_hdp = obj_hdps_Candles.Data.ElementAtOrDefault(idx)

                If obj_hdp Is Nothing Then Continue For

                'Using default selection window
                candles_to_process = DataHelper.GetATRValues(e.True_Range_Type, (DataHelper.GetSelectionData(e, obj_hdps_Candles, idx)), e.Include_Current_Candle)


                ' When no true range values come back, that candle is skipped, so the output can
                ' hold fewer points than candles processed.
                If candles_to_process.Count > 0 Then
                    dec_Price = CDec(DataHelper.CalcAverage(candles_to_process, e.AverageType))

                    obj_chain.Data.Add(New Addin.TechnicalOutputItem(dec_Price, obj_hdp.Date))
                End If

            Next
        Else
            ' Too few candles produces this error and no "ATR" chain at all.
            obj_To_Return.Errors.Add("Data not ready!")
        End If

        Return obj_To_Return

    End Function


End Class
