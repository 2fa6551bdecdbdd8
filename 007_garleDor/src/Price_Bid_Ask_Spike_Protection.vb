' Defines a quote signal that fires when the last trade sits in a chosen position relative to the
' bid and ask. PriceBidAskSpikeProtectionInput carries the signal to emit, the position criterion
' and whether bid/ask integrity is checked. PriceBidAskSpikeProtection.GetData first checks that
' the input is valid and that the quote data is ready. Next, when validation is on, it bails out
' on a quote whose bid is not below its ask. Finally it compares lastTrade with bid and ask by the
' selected criterion. A match replaces the default Condition signal with the configured one.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Enums
Imports garleDor.Collections
Imports garleDor.Addin

<Serializable>
Public NotInheritable Class PriceBidAskSpikeProtectionInput
    Inherits QuoteSignalInput

    ''' <summary>
    ''' Each member names where lastTrade must sit relative to bid and ask; the comparisons for each
    ''' are in PriceBidAskSpikeProtection.GetData.
    ''' </summary>
    Public Enum EnumProtectionCriteria

        Price_Between_Or_At_Bid_Ask

        Price_Between_Bid_Ask

        Price_Above_Bid_Ask

        Price_Below_Bid_Ask

    End Enum

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Specifies the type of signal to emit when criteria is met.
    ''' </summary>
    ''' <returns></returns>
    <Display(Description:="Specifies the type of signal to emit when criteria is met.")>
    Public Property Signals As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Bullish

    ''' <summary>
    ''' Specifies the type of protection when Bid / Ask triggers buy / sell.
    ''' </summary>
    ''' <returns></returns>
    <Display(Description:="Specifies the type of signal to emit when criteria is met.")>
    Public Property [When] As EnumProtectionCriteria

    ''' <summary>
    ''' Checks Bid / Ask.
    ''' True = validates Bid &lt; Ask.
    ''' False = simply check if price is between bid / ask without validating bid / ask integrity.
    ''' </summary>
    ''' <returns></returns>
    <Display(Description:="Specifies the Bidding price must be less than the Asking price.")>
    Public Property Validate_Bid_Ask() As Boolean = True

    ''' <summary>
    ''' Symbol is hidden from data binding, so it is not edited as a bound input field.
    ''' </summary>
    <System.ComponentModel.Bindable(False)>
    Public Overrides Property Symbol As String

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Joins the symbol and the three settings into one label; Trim drops the separating
            ' space when Symbol is empty, and v() is left empty when bid/ask validation is off.
            Return ((Symbol & " ") & String.Format("s({0}) w({1}) v({2})", DataHelper.EnumToTitle(Signals), DataHelper.EnumToTitle([When]), If(Validate_Bid_Ask, "Validate Bid / Ask", ""))).Trim

        End Get
    End Property
End Class


<Serializable>
Public NotInheritable Class PriceBidAskSpikeProtection
    Inherits QuoteSignalBase

    Private _AddinClassInfo As AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New AddinClassInfo
                With _AddinClassInfo
                    .Title = "[i] Price Bid Ask Spike Protection"
                    .Description = "Signals buy / sell when trading within specified Bid / Ask criteria."
                    .UniqueGUID = "0F976BCE-9E44-4A13-9F02-377D3811190A"
                    .AddinType = AddinClassInfo.EnumAddinType.QuoteSignal
                    .Released = New DateTime(2015, 11, 4)
                    .Version = "1.0.0.0"
                    .QuickInfoURL = "http://www.tradinghelp.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/_Quote_Signals/20_Price_Bid_Ask_Spike_Protection.htm"
                End With
            End If
            Return _AddinClassInfo
        End Get
    End Property

    Public Function GetData(ByVal e As PriceBidAskSpikeProtectionInput) As QuoteSignalOutput

        Dim OutputData As QuoteSignalOutput = New QuoteSignalOutput

        With OutputData.Data
            ' Condition is the fallback result, returned on every path where the criterion is not
            ' met.
            .SignalType = SignalOutputItem.EnumSignalType.Condition
        End With

        If e.IsValid = False Then
            OutputData.Errors.Clear()
            OutputData.Errors.Add(CType(e.Errors, List(Of ErrorsItems)))
            If OutputData.Errors.HasErrors = False Then
                OutputData.Errors.Add("Check input")
            End If
            Return OutputData
        End If

        With e.garleDor.Data.Quote(e.Symbol)

            ' Not-ready data returns Condition with an error, before any price is compared.
            If .IsDataReady = False Then
                OutputData.Errors.Add("Data not ready!")
                Return OutputData
            End If

            If e.Validate_Bid_Ask Then
                ' A locked or crossed quote, for example bid 10.2 and ask 10.2, returns Condition
                ' without an error, so no signal fires on inconsistent prices.
                If .bid >= .ask Then
                    Return OutputData
                End If
            End If

            Dim ControlType As Boolean

            Select Case e.When
                Case PriceBidAskSpikeProtectionInput.EnumProtectionCriteria.Price_Above_Bid_Ask
                    ' Both sides must be below lastTrade. For example, bid 10.0, ask 10.2 and last
                    ' 10.5 gives True.
                    ControlType = .ask < .lastTrade _
                                  AndAlso .bid < .lastTrade
                Case PriceBidAskSpikeProtectionInput.EnumProtectionCriteria.Price_Below_Bid_Ask
                    ControlType = .ask > .lastTrade _
                                  AndAlso .bid > .lastTrade
                Case PriceBidAskSpikeProtectionInput.EnumProtectionCriteria.Price_Between_Bid_Ask
                    ' Strict on both sides, so a trade exactly at the bid or the ask does not
                    ' count as between.
                    ControlType = .ask > .lastTrade _
                                  AndAlso .bid < .lastTrade
                Case PriceBidAskSpikeProtectionInput.EnumProtectionCriteria.Price_Between_Or_At_Bid_Ask
                    ' AndAlso binds tighter than OrElse, so this reads as strictly-between or
                    ' equal to ask or equal to bid. For example, bid 10.0, ask 10.2 and last 10.2
                    ' gives True through the ask equality.
                    ControlType = .ask > .lastTrade _
                                  AndAlso .bid < .lastTrade _
                                  OrElse .ask = .lastTrade _
                                  OrElse .bid = .lastTrade
            End Select

            ' ControlType stays False when e.When matches no listed case, leaving the Condition
            ' result.
            If ControlType Then
                OutputData.Data.SignalType = e.Signals
            End If

        End With

        Return OutputData

    End Function

End Class
