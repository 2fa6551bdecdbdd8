' Relative-performance quote signal over a symbol list entered by the user. The input class parses
' that list and validates it against the target symbol. The add-in's GetData calls IsValid first,
' loads a quote for the target and for each listed symbol, and finds the extreme value of the
' chosen field across the list. It emits the configured signal when the target's value equals that
' extreme; otherwise the output stays Hold, with an error when the input is invalid or the data is
' not ready.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes

#Region "Input"

<Serializable()>
Public NotInheritable Class PerformanceComparisonInput
    Inherits QuoteSignalInput

    <Display(Description:="Criteria used to select the stock. The term Absolute indicates the values are calculated on an absolute basis; therefore positive and negative numbers are calculated as positive numbers.")>
    Public Property Criteria As EnumCriteria = EnumCriteria.Best

    <Display(Description:="The value type used in the comparison.")>
    Public Property Value_Type As EnumValueType = EnumValueType.Percentage_Change

    <Display(Description:="Symbols separated by space, comma or semi-colon.")>
    Public Property Symbols As String
    <Display(Description:="Specifies which symbol to target. The target symbol must exist in the symbols list.")>
    Public Property Target_Symbol As String
    ''' <summary>
    ''' Hidden from the form because the target is chosen through Target_Symbol and the candidates
    ''' through Symbols.
    ''' </summary>
    <HideFormMember()>
    Public Overrides Property Symbol As String

    <Display(Description:="Specifies the type of signal to emit when target asset's criteria matches the symbols' criteria. Example: Symbols: MSFT, FB , GOOG ; Target MSFT. This denotes if the MSFT's criteria is the {BEST, WORST, Etc} of the symbols then this signals a Buy or Sell.")>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Buy

    Enum EnumCriteria
        Best
        Worst
        Absolute_Best
        Absolute_Worst
    End Enum

    Enum EnumValueType
        Price
        Change
        Percentage_Change
    End Enum

    ''' <summary>
    ''' Splits Symbols on spaces, commas, semicolons or CRLF, drops empty pieces, then upper-cases
    ''' and trims the rest. For example, "msft; fb,goog" becomes "msft,,fb,goog" and then MSFT, FB,
    ''' GOOG. An empty or Nothing Symbols gives an empty list.
    ''' </summary>
    Public Function GetStocks() As List(Of String)
        Dim s As New List(Of String)
        If Symbols <> Nothing Then
            Dim ar = Symbols.Replace(" ", ",").Replace(";", ",").Replace(vbCrLf, ",").Split(",")
            s = ar.Where(Function(r) r <> Nothing).Distinct.Select(Function(s1) s1.ToUpper.Trim).ToList
        End If
        Return s
    End Function

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Shows the symbol followed by the raw list in parentheses, and Trim removes the
            ' trailing spaces.
            Dim s As String = $"{Symbol} L({Symbols})  "
            Return s.Trim
        End Get
    End Property

    ''' <summary>
    ''' Errors is cleared and rebuilt on every call. The input needs two or more parsed symbols and
    ''' a non-empty target that, once upper-cased and trimmed, appears in the parsed list. The
    ''' membership check runs only when the first two checks pass, so its message is never added on
    ''' top of theirs.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        Dim stocks = GetStocks()
        If stocks.Count < 2 Then Errors.Add("There must be at least 2 stock in the symbols list.")
        If Target_Symbol = Nothing Then Errors.Add("Target symbol is empty.")
        If stocks.Count > 1 AndAlso Target_Symbol <> Nothing AndAlso Not stocks.Contains(Target_Symbol.ToUpper.Trim) Then
            Errors.Add("Target symbol must exist in the symbols list.")
        End If
        Return Not Errors.HasErrors
    End Function

End Class

#End Region
#Region "Macro"
<Serializable()>
Public NotInheritable Class PerformanceComparisonAddin
    Inherits QuoteSignalBase

    Public Sub New()
    End Sub

    Private _AddinClassInfo As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New AddinClassInfo()
                With _AddinClassInfo
                    .Title = "[i] Performance Comparison"
                    .Description = "Signals buy / sell when target symbols numeric value meet the criteria of one within list."
                    .UniqueGUID = "90A7140F-69B1-4F71-9AFE-C90788E1ED0C"
                    .AddinType = AddinClassInfo.EnumAddinType.TechnicalSignal
                    .Released = #03/25/2014#
                    .QuickInfoURL = "http://www.garledor.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/_Quote_Signals/20_Performance_Comparison.htm"
                End With
            End If
            Return _AddinClassInfo
        End Get
    End Property

    Public Function [GetData](e As PerformanceComparisonInput) As QuoteSignalOutput
        Dim o As New QuoteSignalOutput
        ' Hold is the default result, and only a match further down changes it.
        o.Data.SignalType = SignalOutputItem.EnumSignalType.Hold
        If Not e.IsValid() Then
            o.Errors.Clear()
            o.Errors.Add(e.Errors)
            ' This guarantees at least one error message when IsValid fails without recording one.
            If Not o.Errors.HasErrors Then o.Errors.Add("Check input")
            Return o
        End If
        Dim target_quote As Quote = e.garleDor.Data.Quote(e.Target_Symbol)
        ' The target needs IsDataReady, while the listed symbols only need IsAnyDataReady.
        If target_quote.IsDataReady Then
            Dim quotes = e.GetStocks.Select(Function(s) e.garleDor.Data.Quote(s)).ToList
            If quotes.All(Function(s) s.IsAnyDataReady) Then
                ' Maps Value_Type to the quote field name read by GetValueByName, and ChangePCTN
                ' is also the fallback.
                Dim signalField As String = "ChangePCTN"
                Select Case e.Value_Type
                    Case PerformanceComparisonInput.EnumValueType.Change
                        signalField = "Change"
                    Case PerformanceComparisonInput.EnumValueType.Percentage_Change
                        signalField = "ChangePCTN"
                    Case PerformanceComparisonInput.EnumValueType.Price
                        signalField = "lastTrade"
                End Select
                Dim signalValue As Decimal
                ' Absolute criteria compare magnitudes. For changes of -3, 2 and 1, Absolute_Best
                ' gives 3 and Best gives 2.
                Select Case e.Criteria
                    Case PerformanceComparisonInput.EnumCriteria.Absolute_Best
                        signalValue = quotes.Max(Function(s) Math.Abs(s.GetValueByName(signalField)))
                    Case PerformanceComparisonInput.EnumCriteria.Absolute_Worst
                        signalValue = quotes.Min(Function(s) Math.Abs(s.GetValueByName(signalField)))
                    Case PerformanceComparisonInput.EnumCriteria.Best
                        signalValue = quotes.Max(Function(s) s.GetValueByName(signalField))
                    Case PerformanceComparisonInput.EnumCriteria.Worst
                        signalValue = quotes.Min(Function(s) s.GetValueByName(signalField))
                End Select
                ' The target's value, made absolute for the absolute criteria, must equal the
                ' extreme exactly. Ties still signal, so in the example above a target at -3
                ' signals under Absolute_Best.
                If quotes.Any(Function(s) s.symbol = target_quote.symbol AndAlso If(e.Criteria = PerformanceComparisonInput.EnumCriteria.Absolute_Best OrElse e.Criteria = PerformanceComparisonInput.EnumCriteria.Absolute_Worst, Math.Abs(s.GetValueByName(signalField)), s.GetValueByName(signalField)) = signalValue) Then
                    o.Data.SignalType = e.Signals
                End If
                ' Value carries the extreme of the list whether or not the target matched it.
                o.Data.Value = signalValue
            Else
                o.Errors.Add("Data not ready!")
            End If
        Else
            o.Errors.Add("Data not ready!")
        End If
        Return o
    End Function

End Class
#End Region
