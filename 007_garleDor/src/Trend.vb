' Defines the settings for a trend signal and produces buy or sell signals from the direction of
' price between candles. TrendInput chooses between two modes: comparing each candle with the one
' a fixed count earlier, or comparing each candle with the first candle. It also supplies form
' rules that show or hide the count and the projection method as that choice changes.
' Trend.GetData validates the input, loads candles and classifies each comparison as bullish,
' bearish or neutral through the GetBullBear overloads. It emits a buy at the candle low or a sell
' at the candle high, then passes the collected output to Process.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Addin.Utility
Imports garleDor.Data
Imports garleDor.Interfaces
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Rules

<Global.System.Serializable()>
Public NotInheritable Class TrendInput
    Inherits LocalSignalInputBase
    Implements IGenerateDataFormDisplayRules

    ''' <summary>
    ''' GetDataFormDisplayRules answers for this property by its name.
    ''' </summary>
    <Attributes.FormDisplayTrigger()>
    Public Property Type As EnumTrendType = EnumTrendType.Current_To_Candles_Back

    <Display(Description:="Method used to determine how the trendline is calculated.")>
    Public Property Projection_Method As TrendLineProjectionInput.EnumTrendLineProjectionMethod = TrendLineProjectionInput.EnumTrendLineProjectionMethod.First_and_Last_Candle

    Private _Candles As Integer = 3

    ''' <summary>
    ''' The setter raises values below 1 to 1, so 0 or -5 are stored as 1.
    ''' </summary>
    <Display(Description:="Number of candles to use when determining the trend. Minimum value is 1.")>
    Public Property Candles As Integer
        Get
            Return _Candles
        End Get
        Set(value As Integer)
            If (value < 1) Then value = 1
            _Candles = value
        End Set
    End Property

    Public Enum EnumTrendType
        Current_To_Candles_Back
        Current_to_Opening_Candle
    End Enum

    ''' <summary>
    ''' Only a change of Type produces rules: Candles and Projection_Method are shown for the
    ''' look-back mode and hidden for the opening-candle mode. Any other property name returns an
    ''' empty rule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim RET As New DataFormDisplayRule
        Dim showProperties As New Generic.List(Of String)
        Dim hideProperties As New Generic.List(Of String)

        Select Case PropertyName
            Case NameOf(Type)
                showProperties.AddRange({NameOf(Candles), NameOf(TrendInput.Projection_Method)})
                Select Case Type
                    Case EnumTrendType.Current_To_Candles_Back
                        RET.ShowProperties.AddRange(showProperties)
                    Case EnumTrendType.Current_to_Opening_Candle
                        RET.HideProperties.AddRange(showProperties)
                End Select
        End Select

        Return RET
    End Function

    <Display(Description:="Specifies the price points used to calculate the trend.")>
    Public Property Compare_Type As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Open

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return (Symbol & $" c({Candles}) t({Compare_Type.ToString}) m([{Type.ToString}])").Trim
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        TechnicalInputBase.AddMustBeGreaterThan(Errors, NameOf(Candles), Candles, 0)
        IsValid = Not Errors.HasErrors
    End Function
End Class

<Global.System.Serializable()> Public NotInheritable Class Trend
    Inherits LocalSignalBase


    ''' <summary>
    ''' Returns validation errors if the input fails; otherwise an empty candle set gives a Data not
    ''' ready error, and each mode adds at most one signal per candle.
    ''' </summary>
    Public Function GetData(ByVal e As TrendInput) As garleDor.Addin.SignalOutput
        Dim result As New SignalOutput

        If Not e.IsValid Then
            result.Errors.Clear()
            result.Errors.Add(e.Errors)
            If Not result.Errors.HasErrors() Then
                result.Errors.Add("Check input")
            End If

            Return result
        End If

        With e.garleDor.Data.OHLC(e)

            Dim period As Integer = .Data.Count

            If period > 0 Then

                Select Case e.Type
                    Case TrendInput.EnumTrendType.Current_To_Candles_Back

                        ' Needs more candles than the look-back. With Candles = 3 and 10 candles,
                        ' i runs from 3 to 9, while 3 or fewer candles produce no signals and skip
                        ' Process.
                        If .Data.Count > e.Candles Then

                            For i As Integer = e.Candles To period - 1

                                ' firstItem is the current candle despite its name; the signal is
                                ' placed on it.
                                Dim firstItem = .Data(i)
                                Dim lastItem As garleDor.Data.HistoricalDataPoint
                                Dim bullBear As DataHelper.BullBearBehavior3Options

                                Select Case e.Projection_Method

                                    Case TrendLineProjectionInput.EnumTrendLineProjectionMethod.First_and_Last_Candle
                                        ' Compares the candle Candles positions earlier with the
                                        ' current one, for example index 0 against index 3 when
                                        ' Candles = 3 and i = 3.
                                        lastItem = .Data(i - (e.Candles))
                                        'Trend between first and last
                                        bullBear = GetBullBear(lastItem, firstItem, e)

                                    Case TrendLineProjectionInput.EnumTrendLineProjectionMethod.Linear_Regression

                                        Try
                                            ' Fits the Candles candles just before the current
                                            ' one, for example indexes 0 to 2 for i = 3, so the
                                            ' current candle is not in the fit. Any failure in the
                                            ' fit counts as neutral.
                                            bullBear = GetBullBear(DataHelper.SimpleRegressionFit(.Data.Skip(i - e.Candles).Take(e.Candles).ToList, e.Compare_Type))
                                            'Trend based on simple linear regression
                                        Catch ex As Exception
                                            bullBear = DataHelper.BullBearBehavior3Options.Neutral
                                        End Try

                                End Select

                                ' A neutral result emits nothing for this candle.
                                Select Case bullBear
                                    Case DataHelper.BullBearBehavior3Options.Bullish
                                        result.Data.Add(New garleDor.Addin.SignalOutputItem(firstItem.Low, firstItem.Date, Addin.SignalOutputItem.EnumSignalType.Buy))
                                    Case DataHelper.BullBearBehavior3Options.Bearish
                                        result.Data.Add(New garleDor.Addin.SignalOutputItem(firstItem.High, firstItem.Date, Addin.SignalOutputItem.EnumSignalType.Sell))
                                End Select

                            Next

                            Process(result, e)

                        End If

                    Case TrendInput.EnumTrendType.Current_to_Opening_Candle

                        ' Every later candle is compared with the first; a single candle gives no
                        ' signals, but Process still runs.
                        Dim openingCandle = .Data.First

                        For i As Integer = 1 To period - 1
                            Dim currentCandle = .Data(i)
                            'Trend between first and last
                            Dim bullBear = GetBullBear(openingCandle, currentCandle, e)
                            Select Case bullBear
                                Case DataHelper.BullBearBehavior3Options.Bullish
                                    result.Data.Add(New garleDor.Addin.SignalOutputItem(currentCandle.Low, currentCandle.Date, Addin.SignalOutputItem.EnumSignalType.Buy))
                                Case DataHelper.BullBearBehavior3Options.Bearish
                                    result.Data.Add(New garleDor.Addin.SignalOutputItem(currentCandle.High, currentCandle.Date, Addin.SignalOutputItem.EnumSignalType.Sell))
                            End Select
                        Next
                        Process(result, e)
                End Select
            Else
                result.Errors.Add("Data not ready!")
            End If
        End With
        Return result
    End Function


    ''' <summary>
    ''' A down slope is checked before an up slope, so it wins if both flags are set; neither flag
    ''' gives neutral.
    ''' </summary>
    Private Function GetBullBear(A As SimpleRegressionResult) As DataHelper.BullBearBehavior3Options
        If (A.SlopeIsDown) Then
            Return DataHelper.BullBearBehavior3Options.Bearish
        ElseIf (A.SlopeIsUp) Then
            Return DataHelper.BullBearBehavior3Options.Bullish
        Else
            Return DataHelper.BullBearBehavior3Options.Neutral
        End If
    End Function

    ''' <summary>
    ''' A zero price on either side gives neutral. Otherwise a rise from A to B is bullish, for
    ''' example 10 to 12, and a fall is bearish.
    ''' </summary>
    Private Function GetBullBear(A As Decimal, B As Decimal) As DataHelper.BullBearBehavior3Options
        If A = 0 OrElse B = 0 Then
            Return DataHelper.BullBearBehavior3Options.Neutral
        ElseIf A < B Then
            Return DataHelper.BullBearBehavior3Options.Bullish
        ElseIf A > B Then
            Return DataHelper.BullBearBehavior3Options.Bearish
        Else
            Return DataHelper.BullBearBehavior3Options.Neutral
        End If
    End Function

    ''' <summary>
    ''' Only the Y coordinates of the two points are compared.
    ''' </summary>
    Private Function GetBullBear(A As CorrdPoint, B As CorrdPoint) As DataHelper.BullBearBehavior3Options
        Return GetBullBear(A.Y, B.Y)
    End Function

    ''' <summary>
    ''' Reads the price point chosen by Compare_Type from both candles; the default is Open.
    ''' </summary>
    Private Function GetBullBear(A As garleDor.Data.HistoricalDataPoint, B As garleDor.Data.HistoricalDataPoint, C As TrendInput) As DataHelper.BullBearBehavior3Options
        Return GetBullBear(A.GetPricePointValue(C.Compare_Type), B.GetPricePointValue(C.Compare_Type))
    End Function


    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo With {.Title = "[i] Trend Finder", .Description = "Signals buy or sell based on trend slope.", _
                .UniqueGUID = "78E6573E-4FEE-4FCD-B53B-1CE0088A56C6", .AddinType = AddinClassInfo.EnumAddinType.Signal, _
                .QuickInfoURL = "http://www.signalhelp.example/datawarehouse/help/manual/05_working_with_the_platform/_strategies/strategy_reference/signals/20_Trend_Finder.htm"}
        End Get
    End Property
End Class
