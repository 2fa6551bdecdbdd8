' Defines a market-health strategy and its input. The input turns either a preset sector choice or
' a custom list into ticker symbols, and the strategy aggregates one quote field across all of
' them and compares that aggregate against thresholds. MarketHealthAddin.GetData calls IsValid,
' which itself calls GetStocks, and then calls GetStocks again to fetch quotes, so both calls must
' yield the same list. The aggregate is written to the output even when the comparison fails, but
' the signal stays Neither unless the condition holds.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Interfaces
Imports garleDor.Rules

<Serializable()>
Public NotInheritable Class MarketHealthAddin
    Inherits QuoteSignalBase

    Private _AddinClassInfo As AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            ' The metadata is created lazily and cached in the field, so later reads share one
            ' instance.
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New AddinClassInfo
                With _AddinClassInfo
                    .Title = "[i] Market Health"
                    .Description = "Signals buy / sell when market source list matches target criteria. This can be used to determine the health of specific sectors or entire market."
                    .UniqueGUID = "C0290CE9-3927-4AA0-B637-B33D5A1E5566"
                    .AddinType = AddinClassInfo.EnumAddinType.Strategy
                    .Released = #3/25/2014#
                    .QuickInfoURL = "http://help.example/Manual/Strategies/Quote_Signals/20_Market_Health.htm"
                End With
            End If
            Return _AddinClassInfo
        End Get
    End Property

    Public Overloads Function GetData(e As MarketHealthInput) As QuoteSignalOutput
        Dim results As New QuoteSignalOutput

        ' The signal is set before validation so that every early return carries an explicit
        ' Neither signal.
        results.Data.SignalType = SignalOutputItem.EnumSignalType.Neither

        If Not e.IsValid() Then
            results.Errors.Clear()
            results.Errors.Add(e.Errors)
            If Not results.Errors.HasErrors Then results.Errors.Add("Check input")
            Return results
        End If

        Dim Symbols = e.GetStocks.Select(Function(s) e.garleDor.Data.Quote(s)).ToList

        ' If any one symbol lacks ready data, the whole calculation is abandoned rather than
        ' aggregating a subset.
        If Not Symbols.All(Function(s) s.IsAnyDataReady) Then
            results.Errors.Add("Data not ready!")
            Return results
        End If

        ' Maps the chosen value type onto a quote field name that GetValueByName reads. The
        ' initial value also acts as the fallback if Value_Type holds a member not listed below.
        Dim Property_Value = "ChangePCTN"

        Select Case e.Value_Type
            Case MarketHealthInput.EnumValueType.Change
                Property_Value = "Change"
            Case MarketHealthInput.EnumValueType.Percentage_Change
                Property_Value = "ChangePCTN"
            Case MarketHealthInput.EnumValueType.Price
                Property_Value = "lastTrade"
        End Select

        ' Each symbol's field is converted with CDbl, which throws if a value cannot be turned
        ' into a number. The resulting values are then reduced according to Math_Type.
        Dim math_value As Double = MarketMath.CalcMath((From output In Symbols
                                                        Let value = output.GetValueByName(Property_Value)
                                                        Select CDbl(value)), e.Math_Type)

        Dim conditions_met As Boolean = CommonShared.CompareValues(math_value, e.Operator, e.Value_1, e.Value_2)

        ' DirectCast throws InvalidCastException if results.Data is not a TechnicalOutputItem.
        ' Because it is the same object, setting Value here is visible through results.Data.
        Dim output_item = DirectCast(results.Data, TechnicalOutputItem)

        output_item.Value = math_value

        '' Signal sent on source ticker.
        If conditions_met Then
            results.Data.SignalType = e.Signals
        End If

        Return results
    End Function

End Class


''' <summary>
''' Reports whether market is Bullish (buy) , Bearish (sell) or Neither (none)
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public NotInheritable Class MarketHealthInput
    Inherits QuoteSignalInput
    Implements IGenerateDataFormDisplayRules

    Public Enum EnumCriteria
        Fidelity_Sector_ETFs
        FDIS_Fidelity_Consumer_Discretionary
        FENY_Fidelity_Energy
        FSTA_Fidelity_Consumer_Staples
        FNCL_Fidelity_Financials
        FHLC_Fidelity_Health_Care
        FIDU_Fidelity_Industrials
        FTEC_Fidelity_Information_Technology
        FMAT_Fidelity_Materials
        FCOM_Fidelity_Telecommunication_Services
        FUTY_Fidelity_Utilities
        FREL_Fidelity_Real_Estate
        Custom = 99
    End Enum

    <Display(Description:="Specifies the source of determining the market's health or performance.")> <FormDisplayTriggerAttribute()> Public Property Source As EnumCriteria = EnumCriteria.Fidelity_Sector_ETFs

    ''' <summary>
    ''' Returns a fixed 1 and does not read Custom_Associated_Leverage.
    ''' </summary>
    Public Function GetLeverage() As Decimal
        Return 1D
    End Function

    <Display(Description:="Symbols separated by space, comma or semi-colon. All symbols should have the same leverage if list contains even one ETF.")> Public Property Custom_Symbols As String

    <Display(Description:="User should state the known leverage of custom symbols.")> Public Property Custom_Associated_Leverage As Decimal = 1D

    ''' <summary>
    ''' Builds the symbol list for the current Source. An unset or empty Custom_Symbols leaves the
    ''' list empty, which IsValid then rejects.
    ''' </summary>
    Public Function GetStocks() As List(Of String)
        Dim results As New List(Of String)

        Select Case Me.Source
            Case EnumCriteria.FDIS_Fidelity_Consumer_Discretionary, EnumCriteria.FENY_Fidelity_Energy, EnumCriteria.FSTA_Fidelity_Consumer_Staples,
                EnumCriteria.FNCL_Fidelity_Financials, EnumCriteria.FHLC_Fidelity_Health_Care, EnumCriteria.FIDU_Fidelity_Industrials, EnumCriteria.FTEC_Fidelity_Information_Technology, EnumCriteria.FMAT_Fidelity_Materials,
                EnumCriteria.FCOM_Fidelity_Telecommunication_Services, EnumCriteria.FUTY_Fidelity_Utilities, EnumCriteria.FREL_Fidelity_Real_Estate

                ' Single-sector members carry their ticker before the first underscore, so a
                ' member named ABCD_Some_Sector yields the one-element list ABCD. The comma split
                ' never finds more than one piece here.
                results = Source.ToString.Split("_")(0).Split(",").ToList

            Case EnumCriteria.Fidelity_Sector_ETFs
                results = "FDIS,FSTA,FENY,FNCL,FHLC,FIDU,FTEC,FMAT".Split(",").ToList

            Case EnumCriteria.Custom
                If Custom_Symbols <> Nothing Then
                    ' Spaces, semicolons and CR/LF pairs all become commas, empty pieces are
                    ' dropped, and symbols are upper-cased and deduplicated. For example, "abc;
                    ' abc xyz" becomes "abc,,abc,xyz" and then ABC, XYZ.
                    results = (From s In (Custom_Symbols).Replace(" ", ",").Replace(";", ",").Replace(vbCrLf, ",").Split(",") Where s <> Nothing).Select(Function(s) s.ToUpper).Distinct.ToList
                End If
        End Select

        Return results
    End Function

    Public Enum EnumValueType
        Price
        Change
        Percentage_Change
    End Enum

    <Display(Description:="The value type used in the comparison.")> Public Property Value_Type As EnumValueType = EnumValueType.Percentage_Change

    <Display(Description:="Math used to calculate.")> Public Property Math_Type As MarketMath.EnumMathCalculationTypes = MarketMath.EnumMathCalculationTypes.Avg

    ''' <summary>
    ''' Symbol is hidden from the form because the symbols come from Source. SubTitle still prefixes
    ''' it, and Trim removes the leading space when it is empty.
    ''' </summary>
    <HideFormMember()> Public Overrides Property Symbol As String

    <FormDisplayTrigger()> Public Property [Operator] As CommonShared.EnumOperatorTypes = Abstracts.CommonShared.EnumOperatorTypes.Equals
    Public Property Value_1 As Double = 0
    Public Property Value_2 As Double = 0

    <Display(Description:="Specifies the type of signal to emit when target asset's criteria matches the symbols' criteria. Example: Symbols: MSFT, FB , GOOG ; Target MSFT. This denotes if the MSFT's criteria is the {BEST, WORST, Etc} of the symbols then this signals a Buy or Sell.")> Public Property Signals As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Buy

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' D shows both bounds only for operators that need a second value, for example "D(1,
            ' 5)" for Value_1 1 and Value_2 5; otherwise it shows just Value_1, as in "D(1)".
            Return (Symbol & $" A({If(Source = EnumCriteria.Custom, "Custom Symbols", DataHelper.EnumToTitle(Source))}) B({DataHelper.EnumToTitle(Value_Type)}) C({DataHelper.EnumToTitle([Operator])}) D({If(CommonShared.RequiresSecondValue([Operator]), $"{Value_1}, {Value_2}", Value_1)}) ").Trim
        End Get
    End Property

    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        ' Earlier errors are cleared first so that repeated validation does not pile up messages.
        ' GetStocks is fully evaluated here only to count its results.
        If Me.GetStocks.Count < 1 Then Errors.Add("There must be at least 1 stock to check performance.")
        Return Not Me.Errors.HasErrors
    End Function

    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim returns As New DataFormDisplayRule
        Dim rules As New List(Of String)

        Dim ShowOnlyIfTrue As New List(Of String)

        Select Case PropertyName
            Case "Operator"
                ShowOnlyIfTrue.Add("Value_2")
                If CommonShared.RequiresSecondValue([Operator]) Then
                    returns.ShowProperties.AddRange(ShowOnlyIfTrue)
                Else
                    returns.HideProperties.AddRange(ShowOnlyIfTrue)
                End If
            ' Custom_Symbols and Custom_Associated_Leverage are shown only while Source is Custom.
            ' That is the only case in which GetStocks reads Custom_Symbols.
            Case "Source"
                ShowOnlyIfTrue.AddRange({"Custom_Symbols", "Custom_Associated_Leverage"})
                If Me.Source = EnumCriteria.Custom Then
                    returns.ShowProperties.AddRange(ShowOnlyIfTrue)
                Else
                    returns.HideProperties.AddRange(ShowOnlyIfTrue)
                End If
        End Select

        Return returns
    End Function

End Class
