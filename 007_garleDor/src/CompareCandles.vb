' Compares one price point on each of two candles a set number of bars apart, and emits a signal
' on every candle where the chosen relation holds. CompareCandlesInput holds each point's price
' type, how many candles back it sits, and its offset and unit. It also holds the relation between
' the two points. CompareCandles.GetData reads these settings, loads the candle series and the
' quote, and walks every candle with enough history behind it. Validation and runtime failures go
' into the output's error list rather than being thrown.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin.SignalOutputItem

<Serializable> _
Public NotInheritable Class CompareCandlesInput
    Inherits LocalSignalInputBase

#Region " Properties & Variables "

    <Attributes.HideFormMember()>
    Public Overrides Property Include As BuySellInclusionFilter

    <Display(Description:="Specifies the type of signal to emit when trading above or below selected intraday metric.")>
    Public Property Signals As EnumSignalType = EnumSignalType.Buy_Sell
    <Attributes.FormSeparator("Point #1")>
    Public Property Point_1_Type As Data.HistoricalDataPoint.EnumPricePointType
    <Display(Description:="Used to select the candle. 0 denotes current candle. 1 denotes the previous candle.")>
    Public Property Point_1_Index As Integer
        Get
            Return Me._Point_1_Index
        End Get
        Set(value As Integer)
            ' Negative indexes are stored as 0, so a point can never refer to a candle after the
            ' current one; setting -2 keeps 0.
            If value < 0 Then value = 0
            Me._Point_1_Index = value
        End Set
    End Property
    Private _Point_1_Index As Integer

    <Display(Description:="Specifies offset unit.")>
    Public Property Point_1_Offset_Unit As Enums.EnumAmountUnit = Enums.EnumAmountUnit.Amount
    <Display(Description:="Specifies the amount to offset the price.")>
    Public Property Point_1_Offset As Decimal = 0D

    <Display(Description:="Specifies the relative level of Point #1 to Point #2.")>
    <Attributes.FormSeparator("Relative Condition")>
    Public Property [When] As DataHelper.EnumLevelAboveBelowType

    <Attributes.FormSeparator("Point #2")>
    Public Property Point_2_Type As Data.HistoricalDataPoint.EnumPricePointType
    <Display(Description:="Used to select the candle. 0 denotes current candle. 1 denotes the previous candle.")>
    Public Property Point_2_Index As Integer
        Get
            Return Me._Point_2_Index
        End Get
        Set(value As Integer)
            If value < 0 Then value = 0
            Me._Point_2_Index = value
        End Set
    End Property
    ''' <summary>
    ''' Point #2 defaults to 1, so by default the current candle is compared with the previous
    ''' candle.
    ''' </summary>
    Private _Point_2_Index As Integer = 1

    <Display(Description:="Specifies offset unit.")>
    Public Property Point_2_Offset_Unit As Enums.EnumAmountUnit = Enums.EnumAmountUnit.Amount
    <Display(Description:="Specifies the amount to offset the price.")>
    Public Property Point_2_Offset As Decimal = 0D

#End Region

#Region " Methods "

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return MyBase.GetAutoInputTitle
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

#End Region

End Class

<Serializable> _
Public NotInheritable Class CompareCandles
    Inherits LocalSignalBase

#Region " Addin Info "

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With {.UniqueGUID = "8042F3A5-ED82-4150-90AE-1DE0D1606F97",
                                                                                      .Title = "[i] Candles Comparison",
                                                                                      .Description = "Signals buy or sell when comparing the metrics of 2 candles.",
                                                                                      .AddinType = Addin.AddinClassInfo.EnumAddinType.Signals,
                                                                                      .QuickInfoURL = "http://help.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/Signals/20_Candles_Comparison.htm"}
        End Get
    End Property


#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns a SignalOutput that holds either error messages or one signal item per matching
    ''' candle; no data is read unless the input passes IsValid.
    ''' </summary>
    Public Function GetData(e As CompareCandlesInput) As Addin.SignalOutput

        'Setup
        Dim output As New Addin.SignalOutput

        If Not e.IsValid Then 'Validate Input
            'Setup Input Error Message
            output.Errors.Clear()
            output.Errors.Add(e.Errors)
            ' If validation fails without giving any messages, a generic one is added so the
            ' caller still sees a reason.
            If Not output.Errors.HasErrors Then output.Errors.Add("Check input")

        Else

            Try 'Procede

                'Get The Data
                Dim ochl = e.garleDor.Data.OHLC(e)
                ' The point further back sets how much history each comparison needs: the first
                ' usable candle is at this index, so the series must hold at least largestIndex +
                ' 1 candles.
                Dim largestIndex = Math.Max(e.Point_1_Index, e.Point_2_Index)

                Dim QuoteInfo = e.garleDor.Data.Quote(e.Symbol)
                ' A missing quote or a non-positive MinTick counts as not ready, since the quote
                ' is passed to the offset calculation below.
                If QuoteInfo Is Nothing OrElse QuoteInfo.MinTick <= 0D OrElse
                    ochl Is Nothing OrElse ochl.Data.Count <= largestIndex Then
                    output.Errors.Add("Data not ready.")
                Else

                    'Calculate Logic
                    For idx = largestIndex To (ochl.Data.Count - 1)

                        ' With indexes 0 and 1 and five candles, idx runs from 1 to 4, comparing
                        ' candles 1/0, 2/1, 3/2 and 4/3. Because idx starts at largestIndex,
                        ' subtracting either index never goes below zero.
                        Dim Point_1_Value As Decimal = ochl.Data.ElementAtOrDefault(idx - e.Point_1_Index)?.GetPricePointValue(e.Point_1_Type)
                        Dim Point_2_Value As Decimal = ochl.Data.ElementAtOrDefault(idx - e.Point_2_Index)?.GetPricePointValue(e.Point_2_Type)
                        ' The offset computed from the configured amount, unit and quote is added
                        ' to each raw price before the comparison.
                        Point_1_Value += Abstracts.MarketMath.GetOffsetPrice(Point_1_Value, e.Point_1_Offset, e.Point_1_Offset_Unit, QuoteInfo)
                        Point_2_Value += Abstracts.MarketMath.GetOffsetPrice(Point_2_Value, e.Point_2_Offset, e.Point_2_Offset_Unit, QuoteInfo)

                        ' Point #2 is passed before Point #1 to the relation check; a match adds a
                        ' signal tied to candle idx itself, not to the older candle.
                        If DataHelper.IsABoveOrBelow(e.When, Point_2_Value, Point_1_Value) Then output.Data.Add(New Addin.SignalOutputItem(ochl.Data.ElementAtOrDefault(idx), e.Signals)) 'Signal

                    Next

                End If

            Catch ex As Exception
                ' Any exception while fetching or comparing becomes an error message, and signals
                ' already added stay in the output.
                output.Errors.Add(ex.Message)
            End Try

        End If

        Return output
    End Function

#End Region

End Class
