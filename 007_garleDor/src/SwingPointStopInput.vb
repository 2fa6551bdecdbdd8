' Fires a stop when the current price plus an offset crosses the high or low of the candle just
' before the one in which the entry order executed. SwingPointStopInput carries the price type,
' the crossing direction and the offset. GetData finds the order's execution time, finds the last
' bar at or before that time, steps back one bar and compares against that bar's high or low.
' Nothing is kept between calls; each call recomputes from the current bars and quote.
Imports garleDor.Addin
Imports garleDor.Abstracts
Imports garleDor.Data
Imports System.ComponentModel.DataAnnotations

<Serializable>
Public NotInheritable Class SwingPointStopInput
    Inherits TriggerInput

    Public Sub New()
        MyBase.New()
    End Sub

    Private _Trigger_Price As Abstracts.CommonShared.EnumQuotePriceType
    <Display(Description:="Specifies what type of price will trigger the stop.")>
    Public Property Trigger_Price() As Abstracts.CommonShared.EnumQuotePriceType
        Get
            Return _Trigger_Price
        End Get
        Set(value As Abstracts.CommonShared.EnumQuotePriceType)
            _Trigger_Price = value
        End Set
    End Property

    ''' <summary>
    ''' With the default Below, the stop fires when the price drops under the earlier candle's low.
    ''' </summary>
    Private _Trigger_Location As DataHelper.EnumLevelAboveBelowType = DataHelper.EnumLevelAboveBelowType.Below
    <Display(Description:="Specifies where to trigger the stop.")>
    Public Property Trigger_Location() As DataHelper.EnumLevelAboveBelowType
        Get
            Return _Trigger_Location
        End Get
        Set(value As DataHelper.EnumLevelAboveBelowType)
            _Trigger_Location = value
        End Set
    End Property


    ''' <summary>
    ''' Example with Below: a low of 100 and an offset of 0.5 means the quote must fall under 99.5
    ''' before the stop fires.
    ''' </summary>
    Private _Offset As Decimal = 0
    <Display(Description:="Specifies an offset amount to set the stop. This value is added to the price and no assumptions or adjustments are made for long or short order types.")>
    Public Property Offset() As Decimal
        Get
            Return _Offset
        End Get
        Set(value As Decimal)
            _Offset = value
        End Set
    End Property


End Class

<Serializable>
Public NotInheritable Class SwingPointStop
    Inherits TriggerBase


    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Dim t As New AddinClassInfo With {.Title = "[i] Use Previous Candle Before Order", .Description = "Signals a stop based on the last high or low based on the previous candle before the order. Warning!!! If no previous candle exist the stop will fire immediately."}
            t.UniqueGUID = "4120307D-2E53-4C0D-B439-521F52383A5E"
            t.AddinType = AddinClassInfo.EnumAddinType.Trigger_Class
            t.Released = #11/30/2014#
            Return t
        End Get
    End Property

    Public Overrides Function Triggers(e As EnumOrderLegType) As Boolean
        Return e <> EnumOrderLegType.Order_Leg_Only
    End Function

    Public Function GetData(e As SwingPointStopInput) As TriggerOutput
        Dim Output As New TriggerOutput
        ' The same invalid-input handling as other triggers, so an invalid input always returns at
        ' least one error.
        If e.IsValid = False Then
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Output.Errors.HasErrors = False Then Output.Errors.Add("Check input")
            Return Output
        End If

        Dim OHLC As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Dim Quote As Quote = e.garleDor.Data.Quote(e.Symbol)

        ' More than two bars are required before any bar lookup is attempted.
        If OHLC.IsDataReady AndAlso OHLC.Data.Count > 2 AndAlso Quote.IsDataReady Then

            Dim OrderDateTime As DateTime = Now() ' assume plenty of time since the new candle has occured
            If e.AssociatedOrderInfo.HasEntryInfo Then
                ' The entry time from AssociatedOrderInfo is used as given, whereas an order's
                ' response time is snapped with GetSnapPoint.
                OrderDateTime = e.AssociatedOrderInfo.EntryExecutedTime
            Else
                Dim AssociatedOrder As Abstracts.Order = e.garleDor.Order.GetAssociatedOrder(e.AssociatedOrderInfo)
                If AssociatedOrder IsNot Nothing Then
                    OrderDateTime = OHLC.GetSnapPoint(AssociatedOrder.ResponseExecutedTime)
                End If
            End If

            Dim Price As Decimal = GetPrice(Quote, e.Trigger_Price) + e.Offset

            ' This is the last bar dated at or before the order time, i.e. the bar the order
            ' falls in.
            Dim hdpc As HistoricalDataPoint = OHLC.Data.LastOrDefault(Function(k) k.Date <= OrderDateTime)
            If hdpc Is Nothing Then
                Output.Errors.Add("Not enough info!")
                Return Output
            End If

            ' Math.Max clamps the index at zero, so when the order's bar is the first bar, that
            ' same bar is compared instead of an earlier one.
            hdpc = OHLC.Data.ElementAtOrDefault(Math.Max(0, OHLC.IndexOf(hdpc) - 1))
            If hdpc Is Nothing Then
                Output.Errors.Add("Not enough info!")
                Return Output
            End If

            Select Case e.Trigger_Location
                Case DataHelper.EnumLevelAboveBelowType.Above
                    ' The comparisons are strict, so a price exactly equal to the high or low does
                    ' not fire.
                    If Price > hdpc.High Then Output.PriceConditionMet = True
                Case DataHelper.EnumLevelAboveBelowType.Below
                    If Price < hdpc.Low Then Output.PriceConditionMet = True
            End Select
        Else
            Output.Errors.Add("Data not ready!")
        End If
        Return Output
    End Function


End Class
