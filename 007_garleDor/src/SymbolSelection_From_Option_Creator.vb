' Builds one option symbol from an underlying stock. It picks an expiry Friday a chosen number of
' weeks or months ahead, takes an at-the-money price from the underlier's quote, rounds it to a
' listed strike, and then steps a set number of strikes up or down. GetDataShared validates the
' input, checks that the quote is ready, fetches the strikes for the expiry from GetDate and
' passes them to SetFinalSymbol. SetFinalSymbol sorts the distinct strikes and asks GetFinalQuote
' for the option, whose symbology becomes the output's only entry. Each failure adds an error
' instead and leaves the output's data empty.
Imports System.ComponentModel.DataAnnotations

Imports garleDor.Abstracts.MarketMath
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Enums
Imports garleDor.Interfaces
Imports garleDor.Provider

Public Class SymbolSelection_FromOptionCreator_Input
    Inherits SymbolSelectorInput

    Public Enum EnumStrike_Round_Method
        <Display(Description:="Round to nearest strike price.")> Round_to_Nearest_Strike
        <Display(Description:="Round to lower strike price.")> Round_to_Lower_Strike
        <Display(Description:="Round to higher strike price.")> Round_to_Higher_Strike
    End Enum
    Public Enum EnumOptionDateOffestUnit
        Weekly
        Monthly
    End Enum

    Public Enum EnumOptionStrike_Offset_From_Type
        <Display(Description:="Will use Option Type selection.")> Auto_Use_Option_Target
        <Display(Description:="Strike will offset from call.")> Use_Call
        <Display(Description:="Strike will be offset from pur.")> Use_Put
    End Enum

    Public Enum EnumATMSelectionType
        <Display(Description:="At the money will be selected based on underlying opening price.")> From_Opening_Price
        <Display(Description:="At the money will be selected based on underlying previous close price.")> From_Previous_Close
        <Display(Description:="At the money will be selected based on underlying current last price.")> From_Current_Price
        <Display(Description:="At the money will be selected based on underlying current ask price.")> From_Current_Price_Ask
        <Display(Description:="At the money will be selected based on underlying current bid price.")> From_Current_Price_Bid
        <Display(Description:="At the money will be selected based on underlying current mid price.")> From_Current_Price_Mid
    End Enum


    ''' <summary>
    ''' Reads and writes the base Symbol, so IsValid and GetDataShared, which use Symbol, see the
    ''' value set here.
    ''' </summary>
    <Display(Description:="Underlying Symbol.")>
    Public Property Underlier_Symbol As String
        Get
            Return MyBase.Symbol
        End Get
        Set(value As String)
            MyBase.Symbol = value
        End Set
    End Property

    <Display(Description:="At the money selection method.")>
    <FormSeparatorAttribute("Date / Offset")>
    Public Property Option_Selection As EnumATMSelectionType

    <Display(Description:="Type of option.")>
    Public Property Option_Type As EnumOptionCallPut

    <FormSeparatorAttribute("Date / Offset")>
    Public Property Target_Date_Type As EnumOptionDateOffestUnit
    Private mDate_Offset_Increment As Integer
    ''' <summary>
    ''' Negative values are stored as zero, so GetDate never moves back before the nearest expiry
    ''' still trading.
    ''' </summary>
    Public Property Date_Offset_Increment As Integer
        Get
            Return mDate_Offset_Increment
        End Get
        Set(value As Integer)
            If value < 0 Then
                value = 0
            End If
            mDate_Offset_Increment = value
        End Set
    End Property

    ''' <summary>
    ''' Counted in positions in the strike list, not in price units. Negative values step to lower
    ''' strikes.
    ''' </summary>
    <Display(Description:="At the money strike selection offset.")>
    <FormSeparatorAttribute("Strike / Offset")>
    Public Property Strike_Offset_Increment As Integer
    Public Property Strike_Round_Method As EnumStrike_Round_Method


    Public Overrides Function Save() As Xml.Linq.XElement
        Return MyBase.Save

    End Function

    Public Overrides Sub Load(e As System.Xml.Linq.XElement)
        MyBase.Load(e)

    End Sub

    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        MyBase.IsValid()
        If Symbol = Nothing Then Errors.Add("Please enter underlier symbol.")
        Return Not Errors.HasErrors
    End Function

    ''' <summary>
    ''' Each branch first finds the nearest expiry whose intraday end time has not passed, and only
    ''' then applies Date_Offset_Increment, so an offset of 0 means that nearest expiry.
    ''' </summary>
    Public Function GetDate() As Date
        Dim Date_Target As Date
        Select Case Target_Date_Type
            Case EnumOptionDateOffestUnit.Weekly
                Date_Target = GetXDayInWeek(DayOfWeek.Friday)
                Dim d As Date = IntraDayEndTime(Date_Target)
                If Now > d Then Date_Target = GetXDayInWeek(DayOfWeek.Friday).AddDays(7)
                ' The date is re-aligned to the Friday of its week before adding whole weeks. If
                ' the first Friday had already ended, an offset of 2 gives the Friday two weeks
                ' after the following one.
                Date_Target = GetXDayInWeek(Date_Target, DayOfWeek.Friday).AddDays(Date_Offset_Increment * 7)
            Case EnumOptionDateOffestUnit.Monthly
                ' Monthly expiries are the third Friday. The offset adds whole months to the first
                ' day of the base month, and that month's third Friday is then looked up again.
                Date_Target = GetXWeekDayInMonth(GetFirstDayOfMonth(), DayOfWeek.Friday, 3)
                If Now > IntraDayEndTime(Date_Target) Then Date_Target = GetXWeekDayInMonth(GetFirstDayOfMonth().AddMonths(1), DayOfWeek.Friday, 3)
                Date_Target = GetXWeekDayInMonth(GetFirstDayOfMonth(Date_Target).AddMonths(Date_Offset_Increment), DayOfWeek.Friday, 3)
        End Select
        Return Date_Target
    End Function


    ''' <summary>
    ''' Only t.Strike_Round_Method is read from t; every other setting comes from this instance, and
    ''' SetFinalSymbol passes the same object for both. Prices must be distinct and sorted ascending
    ''' for the search below. The method returns Nothing when the strike offset runs past either end
    ''' of the list.
    ''' </summary>
    Public Function GetFinalQuote(Prices As List(Of Decimal), q As Abstracts.Quote, t As SymbolSelection_FromOptionCreator_Input) As Abstracts.Quote
        Dim Target_Price, Value_ATM As Decimal

        Dim CurrentQuote = q


        Dim OptBuilder As New Abstracts.Quote(Underlier_Symbol)
        OptBuilder.optionUnderlier = Underlier_Symbol

        ' Each selection type reads one field of the underlier quote. That value is the reference
        ' price the strikes are matched against.
        Select Case Option_Selection
            Case SymbolSelection_FromOptionCreator_Input.EnumATMSelectionType.From_Current_Price
                Value_ATM = CurrentQuote.lastTrade
            Case SymbolSelection_FromOptionCreator_Input.EnumATMSelectionType.From_Current_Price_Ask
                Value_ATM = CurrentQuote.ask
            Case SymbolSelection_FromOptionCreator_Input.EnumATMSelectionType.From_Current_Price_Bid
                Value_ATM = CurrentQuote.bid
            Case SymbolSelection_FromOptionCreator_Input.EnumATMSelectionType.From_Current_Price_Mid
                Value_ATM = CurrentQuote.mid
            Case SymbolSelection_FromOptionCreator_Input.EnumATMSelectionType.From_Opening_Price
                Value_ATM = CurrentQuote.open
            Case SymbolSelection_FromOptionCreator_Input.EnumATMSelectionType.From_Previous_Close
                Value_ATM = CurrentQuote.prevClose
        End Select

        Dim Date_Final = GetDate()
        Select Case Option_Type
            Case EnumOptionCallPut.Call_Option
                OptBuilder.OptionType = Abstracts.OptionChainBase.EnumchainType.call
            Case EnumOptionCallPut.Put_Option
                OptBuilder.OptionType = Abstracts.OptionChainBase.EnumchainType.put
        End Select
        OptBuilder.SetExpiration(Date_Final)

        ' Start is the highest strike at or below the price and Inverse is the lowest strike above
        ' it. When one of them does not exist, the other is used for both. For example, with
        ' strikes 100, 105, 110 and a price of 103.2: Start is 100, Inverse is 105 and Mid is 102.5.
        Dim Start As Decimal = Prices.LastOrDefault(Function(i) i <= Value_ATM)
        Dim Inverse As Decimal = Prices.FirstOrDefault(Function(i) i > Value_ATM)
        ' These two lines cover a price above the top strike or below the bottom one. In those
        ' cases both bounds take the nearest end strike instead of the default zero.
        If Not Prices.Any(Function(i) i > Value_ATM) Then Inverse = Start
        If Not Prices.Any(Function(i) i <= Value_ATM) Then Start = Inverse
        Dim Mid As Decimal = (Start + Inverse) / 2

        Select Case t.Strike_Round_Method
            Case SymbolSelection_FromOptionCreator_Input.EnumStrike_Round_Method.Round_to_Higher_Strike
                Target_Price = Inverse
            Case SymbolSelection_FromOptionCreator_Input.EnumStrike_Round_Method.Round_to_Lower_Strike
                Target_Price = Start
            Case SymbolSelection_FromOptionCreator_Input.EnumStrike_Round_Method.Round_to_Nearest_Strike
                ' A price exactly at Mid goes to the higher strike. In the example above, 103.2 is
                ' not below 102.5, so the result is 105.
                If Value_ATM < Mid Then Target_Price = Start Else Target_Price = Inverse
        End Select

        ' The offset counts list positions from the rounded strike. With strikes 100, 105 and 110
        ' and 105 at index 1, an offset of 1 gives 110 and -1 gives 100. An offset of 2 points
        ' past the end, so the indexer throws and the method returns Nothing.
        If Strike_Offset_Increment <> 0 Then
            Dim IndexOf = Prices.IndexOf(Target_Price)
            Try
                Target_Price = Prices(IndexOf + Strike_Offset_Increment)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        OptBuilder.strikePrice = Target_Price

        Return OptBuilder
    End Function
End Class

Public NotInheritable Class SymbolSelection_FromOptionCreator
    Inherits SymbolSelectorBase
    Implements ICanSetSymbolSelectorDirectly


    ''' <summary>
    ''' The output is one constructed option symbol, and the base class's final filter and symbol
    ''' avoidance support are turned off for it.
    ''' </summary>
    Public Sub New()
        MyBase.SupportsFinalFilter = False
        MyBase.SupportsSymbolAvoidance = False
    End Sub


    Public Overloads Function GetData(e As SymbolSelection_FromOptionCreator_Input) As SymbolSelectorOutput
        Return GetDataShared(e)
    End Function
    ''' <summary>
    ''' Each failed check adds one message to the output's errors. Only the full path through
    ''' SetFinalSymbol adds a symbol.
    ''' </summary>
    Public Shared Function GetDataShared(e As SymbolSelection_FromOptionCreator_Input) As SymbolSelectorOutput

        Dim Output As New SymbolSelectorOutput()
        If e.IsValid Then


            Dim q_SWrap = e.garleDor.Data.Quote(e.Symbol)

            ' The quote must be ready because GetFinalQuote reads its price fields for the
            ' at-the-money value.
            If q_SWrap.IsAnyDataReady Then

                Dim g As New Provider.OptionsChainDirectInput()
                g.ExpirateDate = e.GetDate
                g.Symbol = e.Symbol

                ' Both the strike list and the expiry set on the option come from GetDate, so the
                ' strikes belong to the same expiry the symbol uses.
                Dim OptionStrikes = e.garleDor.Data.GetOptionChainStrikes(e.Symbol, e.GetDate)
                If OptionStrikes.Count > 0 Then
                    SetFinalSymbol(e, OptionStrikes, Output, q_SWrap)
                Else
                    Output.Errors.Add("Option Strikes not ready " & e.Symbol)
                End If
            Else
                Output.Errors.Add("Quote not ready " & e.Symbol)
            End If
        Else
            Output.Errors.Add(e.Errors)
        End If


        Return Output
    End Function

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim ep As New AddinClassInfo With {.Title = "[i] Option Auto Selector", .Description = "Selects option automatically based on various criteria i.e. ATM offsets and other criteria."}
            ep.UniqueGUID = "4B676077-3A4A-413C-A1B5-FADEE48BF9F5"
            ep.AddinType = AddinClassInfo.EnumAddinType.Use_In_Symbol_Selector
            ep.Released = #04/12/2016#
            Return ep
        End Get
    End Property

    ''' <summary>
    ''' A null or empty chain is reported as an error rather than searched.
    ''' </summary>
    Public Shared Sub SetFinalSymbol(e As SymbolSelection_FromOptionCreator_Input, d As List(Of Abstracts.OptionChain), o As SymbolSelectorOutput, q As Abstracts.Quote)
        If d Is Nothing OrElse d.Count = 0 Then
            o.Errors.Add("Option Chain Data is not ready")
            Exit Sub
        End If
        ' Several chain entries can share a strike, so duplicates are removed before sorting.
        ' GetFinalQuote's positional offsets count each distinct strike once.
        Dim Prices1 As IEnumerable(Of Decimal) = d.Select(Function(x) x.strikePrice).Distinct()
        Dim Prices As List(Of Decimal) = Prices1.OrderBy(Function(i) i).ToList()
        Dim Price = e.GetFinalQuote(Prices, q, e)

        ' Nothing here means the strike offset stepped outside the strike list.
        If Price Is Nothing Then
            o.Errors.Add("Can't set strike price. Strike offset may be too high or low.")
            Exit Sub
        End If
        o.Data.Add(Price.ToOptionSymbology())
    End Sub

End Class
