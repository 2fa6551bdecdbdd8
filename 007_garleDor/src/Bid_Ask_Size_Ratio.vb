' Signals a quote when the ratio of bid size to ask size meets a configured comparison.
' BidAskSizeRatioInput holds the settings, and BidAskSizeRatio.GetData reads them. After
' validating the input, GetData looks up the live quote for the symbol and divides bid size by ask
' size. It compares that ratio with Bid_Factor divided by Ask_Factor using Condition. When both
' sizes are positive the output carries the computed ratio, and it carries the configured signal
' type only when the comparison holds.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Abstracts.CommonShared

<Serializable>
Public NotInheritable Class BidAskSizeRatioInput
    Inherits garleDor.Addin.QuoteSignalInput


    <Display(Description:="Specifies the type of signal to emit when criteria is met.")>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.BUY

    Private _Bid_Ratio As Decimal = 4
    <Display(Description:="Bid size factor.")>
    Public Property Bid_Factor As Decimal
        Get
            Return _Bid_Ratio

        End Get
        Set(value As Decimal)
            ' Clamping to at least 1 keeps the target ratio Bid_Factor / Ask_Factor positive with
            ' a non-zero divisor; the default 4 against an Ask_Factor of 1 asks for bids four
            ' times the asks.
            If value < 1 Then value = 1
            _Bid_Ratio = value

        End Set
    End Property

    Private _Ask_Ratio As Decimal = 1
    <Display(Description:="Ask size factor.")>
    Public Property Ask_Factor As Decimal
        Get
            Return _Ask_Ratio

        End Get
        Set(value As Decimal)
            If value < 1 Then value = 1
            _Ask_Ratio = value

        End Set
    End Property

    <Display(Description:="")>
    Public Condition As DataHelper.EnumOperatorTypeSimple = DataHelper.EnumOperatorTypeSimple.Greater_Than_or_Equal


    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The placeholders are reordered so the condition title comes first; Trim drops the
            ' leading space when Symbol is empty.
            Return (Symbol & String.Format(" c{2} b({0}) to a({1}) ratio", Bid_Factor, Ask_Factor, DataHelper.EnumToTitle(Condition))).Trim
        End Get
    End Property

End Class


<Serializable>
Public NotInheritable Class BidAskSizeRatio
    Inherits garleDor.Addin.QuoteSignalBase


    Private _AddinClassInfo As Addin.AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            ' Built on first access and cached in the field for later calls.
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New Addin.AddinClassInfo
                With _AddinClassInfo
                    .Title = "[i] Bid / Ask Size Ratio"
                    .Description = "Signals buy or sell based on Bid / Ask size ratio criteria."
                    .UniqueGUID = "7657F7CE-E0C3-4476-86D6-604BD75A7C0C"
                    .AddinType = Addin.AddinClassInfo.EnumAddinType.QuoteSignals
                    .Released = New Date(2015, 11, 11)
                    .QuickInfoURL = "http://www.help.example/Manual/Strategy_Reference/_Quote_Signals/20_Bid_Ask_Size_Ratio.htm"
                End With
            End If

            Return _AddinClassInfo
        End Get
    End Property

    '----------------- Get Data ------------------
    ' this is where all the logic is done
    Public Function GetData(e As BidAskSizeRatioInput) As Addin.QuoteSignalOutput

        Dim n As New Addin.QuoteSignalOutput
        If Not e.IsValid Then
            ' Errors is cleared before the input's errors are copied in, and a generic message is
            ' added if the input was invalid without saying why.
            n.Errors.Clear()
            n.Errors.Add(e.Errors)
            If Not n.Errors.HasErrors Then
                n.Errors.Add("Check input")
            End If
            Return n
        End If

        Dim currentQuote As Abstracts.Quote = e.garleDor.Data.Quote(e.Symbol)

        ' Both sizes must be positive so the division below cannot divide by zero; otherwise no
        ' signal or value is set and only an error is returned.
        If currentQuote.bidSize > 0 AndAlso currentQuote.askSize > 0 Then

            Dim CurrentSignal As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.NOTSET

            ' Example: bidSize 800 and askSize 200 give 4; with the default factors the target is
            ' 4 / 1 = 4, so Greater_Than_or_Equal holds and Signals is emitted.
            Dim checkVal As Decimal = CDec(currentQuote.bidSize / currentQuote.askSize)
            Dim buyVal As Decimal = e.Bid_Factor / e.Ask_Factor

            ' Condition is converted by its underlying value to the wider operator enum that
            ' CompareValues takes.
            If CompareValues(checkVal, CType(e.Condition, EnumOperatorTypes), buyVal) Then
                CurrentSignal = e.Signals
            End If

            ' When the comparison fails the type stays NOTSET, but the ratio is still reported as
            ' the value.
            n.Data.SignalType = CurrentSignal
            n.Data.Value = checkVal
        Else
            n.Errors.Add("Data not ready!")
        End If

        Return n
    End Function

End Class
