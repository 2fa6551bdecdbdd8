' Turns spread indicator values into buy/sell markers on a chart, and defines the input classes
' that configure that signal and several other indicator-based signals. SpreadSignal.GetData
' checks the SpreadSignalInput, makes sure chart data is ready, and fetches the spread series. It
' keeps only values that pass the input's MeetsTargets test, pins each one to the chart bar with a
' matching timestamp, and then hands the result to the base class Process. Each input class sets
' its defaults in its constructor. It also answers GetDataFormDisplayRules, so an editing form can
' show or hide the second comparison field depending on the selected operator.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts

''' <summary>
''' A sealed signal add-in. Its single public operation, GetData, takes a SpreadSignalInput and
''' returns signal points placed at chart close prices.
''' </summary>
<Serializable()>
Public NotInheritable Class SpreadSignal
    Inherits LocalSignalBase

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A fresh AddinClassInfo is built on every read, so callers never share or mutate a cached
    ''' instance. The fixed GUID is what identifies this add-in, and AddinType places it among
    ''' strategy result add-ins.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim info As New Addin.AddinClassInfo() With
               {
                .Title = "[i] Spread Signal",
                .Description = "Provides buy /sell signals based on various technical values combinations."
               }
            info.UniqueGUID = "CC808101-16BF-45C0-9AAF-026CA52E263F"
            info.AddinType = Addin.AddinClassInfo.EnumAddinType.Strategy_Results
            info.Released = #04/11/2013#
            Return info
        End Get
    End Property

    ''' <summary>
    ''' The method returns early, with errors filled in, at three checkpoints: an invalid input,
    ''' chart data that is not ready, and an indicator call that reports errors. Only when all three
    ''' pass does it build signals.
    ''' </summary>
    Public Function GetData(ByVal e As SpreadSignalInput) As Addin.SignalOutput

        Dim result As New Addin.SignalOutput

        ' Any errors already on the result are replaced by the input's own errors. If the input
        ' reports invalid but carries no messages, the generic "Check input" is added, so an
        ' invalid request never comes back with an empty error list.
        If (Not e.IsValid) Then
            result.Errors.Clear()
            result.Errors.Add(e.Errors)
            If (Not result.Errors.HasErrors) Then result.Errors.Add("Check input")
            Return result
        End If

        'Get Data points to reference for this signal
        Dim chartData = e.garleDor.Data.OHLC(e)
        ' The chart bars are needed later to price each signal, so there is no point computing
        ' indicator values when they are unavailable.
        If (Not chartData.IsDataReady) Then
            result.Errors.Add("Chart data is not ready")
            Return result
        End If

        'Get the Spread values for the desired time duration
        Dim oValues = A.Spread_IndicatorShared.GetData(e)

        ' Indicator errors are forwarded unchanged, and no partial signals are produced.
        If (oValues.Errors.Any) Then
            result.Errors.Add(oValues.Errors)
            Return result
        End If

        'Select the Spread values to be used
        Dim item = oValues.Data(2)

        'Process the data for signal generation
        If (item.Data.Any) Then
            ' The series used is the one at index 2 of the indicator output, so the indicator must
            ' return at least three series or the indexing fails. Each spread value is tested on
            ' its own, and several matches in the same bar each add a separate point.
            item.Data.ForEach(Sub(d)
                                  ' The comparison uses the input's operator with its upper and
                                  ' lower targets. For example, Greater_Than_or_Equals with an
                                  ' upper target of 1.5 passes a value of 1.7 and rejects 1.2.
                                  If (e.MeetsTargets(d.Value)) Then

                                      'Get the datapoint on the chart which matched the date and time of the value processed
                                      Dim cpt = chartData.Data.FirstOrDefault(Function(p) CommonShared.IsSameDateHourMinute(p.Date, d.Date))

                                      'Add signal onto the chart
                                      If (cpt IsNot Nothing) Then
                                          ' The signal is priced at the matched bar's close and
                                          ' stamped with the spread value's own date. It carries
                                          ' the signal type chosen on the input. Values with no
                                          ' matching bar are dropped silently.
                                          result.Data.Add(New Addin.SignalOutputItem(cpt.Close, d.Date, e.Signals))
                                      End If
                                  End If
                              End Sub)
        End If

        ' Process receives the finished list along with the input, so it must run after every
        ' point has been added.
        Call Process(result, e)

        'Clear reference to chart data to light release memory used by the chart data for this series
        e = Nothing

        Return result
    End Function


End Class

<Serializable()>
Public NotInheritable Class GenericIndicatorInputWMA_TTS
    Inherits GenericIndicatorInputWma
    Implements garleDor.Interfaces.IAddinInputComparesValuesWithOperator, garleDor.Interfaces.IAddinInputSignals, garleDor.Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Defaults are to emit both buy and sell signals, compare with greater-than-or-equals, and
    ''' start both comparison values at zero.
    ''' </summary>
    Sub New()
        MyBase.New()
        Me.Signals = Addin.SignalOutputItem.EnumSignalType.Both_Sell_and_Buy_Signals
        Me.Operator = CommonShared.EnumOperatorTypes.Greater_Than_or_Equals
        Me.Value_1 = 0
        Me.Value_2 = 0
    End Sub

    Public Property Signals() As Addin.SignalOutputItem.EnumSignalType Implements Interfaces.IAddinInputSignals.Signals

#Region " Display Options "

    Public Property [Operator] As CommonShared.EnumOperatorTypes Implements Interfaces.IAddinInputComparesValuesWithOperator.Operator

    Public Property Value_1() As Double Implements Interfaces.IAddinInputComparesValuesWithOperator.Value_1

    <Display()>
    Public Property Value_2() As Double Implements Interfaces.IAddinInputComparesValuesWithOperator.Value_2

#End Region

    ''' <summary>
    ''' Only a change to "Operator" produces rules, and any other property name returns an empty
    ''' rule set. Value_2 is shown when the current operator needs a second bound and hidden
    ''' otherwise.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim rules = New Rules.DataFormDisplayRule

        Dim l_hide_fields As New List(Of String),
             l_show_fields As New List(Of String)

        Select Case PropertyName
            Case "Operator"
                l_show_fields.Add("Value_2")
                If (CommonShared.RequiresSecondValue([Operator])) Then
                    rules.ShowProperties.AddRange(l_show_fields)
                Else
                    rules.HideProperties.AddRange(l_show_fields)
                End If
        End Select

        Return rules
    End Function

End Class

<Serializable()>
Public NotInheritable Class GenericIndicatorInputAd_TTS
    Inherits GenericIndicatorInputAd
    Implements garleDor.Interfaces.IAddinInputComparesValuesWithOperator, garleDor.Interfaces.IAddinInputSignals, garleDor.Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' This sets the same defaults as the other indicator inputs here: both signal directions,
    ''' greater-than-or-equals, and zeroed values.
    ''' </summary>
    Sub New()
        MyBase.New()
        Me.Signals = Addin.SignalOutputItem.EnumSignalType.Both_Sell_and_Buy_Signals
        Me.Operator = CommonShared.EnumOperatorTypes.Greater_Than_or_Equals
        Me.Value_1 = 0
        Me.Value_2 = 0
    End Sub

    Public Property Signals() As Addin.SignalOutputItem.EnumSignalType Implements Interfaces.IAddinInputSignals.Signals

#Region " Display Options "

    Public Property [Operator] As CommonShared.EnumOperatorTypes Implements Interfaces.IAddinInputComparesValuesWithOperator.Operator

    Public Property Value_1() As Double Implements Interfaces.IAddinInputComparesValuesWithOperator.Value_1

    <Display()>
    Public Property Value_2() As Double Implements Interfaces.IAddinInputComparesValuesWithOperator.Value_2

#End Region

    ''' <summary>
    ''' This reacts only to the "Operator" property. It toggles the visibility of Value_2 based on
    ''' whether the current operator takes a second value.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim rules = New Rules.DataFormDisplayRule

        Dim l_hide_fields As New List(Of String),
             l_show_fields As New List(Of String)

        Select Case PropertyName
            Case "Operator"
                l_show_fields.Add("Value_2")
                If (CommonShared.RequiresSecondValue([Operator])) Then
                    rules.ShowProperties.AddRange(l_show_fields)
                Else
                    rules.HideProperties.AddRange(l_show_fields)
                End If
        End Select

        Return rules
    End Function

End Class

<Serializable()>
Public NotInheritable Class GenericIndicatorInputObv_TTS
    Inherits GenericIndicatorInputObv
    Implements garleDor.Interfaces.IAddinInputComparesValuesWithOperator, garleDor.Interfaces.IAddinInputSignals, garleDor.Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Defaults give both buy and sell signals, a greater-than-or-equals comparison, and zero for
    ''' both targets.
    ''' </summary>
    Sub New()
        MyBase.New()
        Me.Signals = Addin.SignalOutputItem.EnumSignalType.Both_Sell_and_Buy_Signals
        Me.Operator = CommonShared.EnumOperatorTypes.Greater_Than_or_Equals
        Me.Value_1 = 0
        Me.Value_2 = 0
    End Sub

    Public Property Signals() As Addin.SignalOutputItem.EnumSignalType Implements Interfaces.IAddinInputSignals.Signals

#Region " Display Options "

    Public Property [Operator] As CommonShared.EnumOperatorTypes Implements Interfaces.IAddinInputComparesValuesWithOperator.Operator

    Public Property Value_1() As Double Implements Interfaces.IAddinInputComparesValuesWithOperator.Value_1

    <Display()>
    Public Property Value_2() As Double Implements Interfaces.IAddinInputComparesValuesWithOperator.Value_2

#End Region

    ''' <summary>
    ''' For any property other than "Operator" this returns empty rules. For "Operator" it shows or
    ''' hides Value_2 according to the operator.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim rules = New Rules.DataFormDisplayRule

        Dim l_hide_fields As New List(Of String),
             l_show_fields As New List(Of String)

        Select Case PropertyName
            Case "Operator"
                l_show_fields.Add("Value_2")
                If (CommonShared.RequiresSecondValue([Operator])) Then
                    rules.ShowProperties.AddRange(l_show_fields)
                Else
                    rules.HideProperties.AddRange(l_show_fields)
                End If
        End Select

        Return rules
    End Function

End Class

<Serializable()>
Public NotInheritable Class GenericIndicatorInputWillR_TTS
    Inherits GenericIndicatorInputWillR
    Implements garleDor.Interfaces.IAddinInputComparesValuesWithOperator, garleDor.Interfaces.IAddinInputSignals, garleDor.Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' This starts with both signal directions enabled, a greater-than-or-equals operator, and zero
    ''' targets.
    ''' </summary>
    Sub New()
        MyBase.New()
        Me.Signals = Addin.SignalOutputItem.EnumSignalType.Both_Sell_and_Buy_Signals
        Me.Operator = CommonShared.EnumOperatorTypes.Greater_Than_or_Equals
        Me.Value_1 = 0
        Me.Value_2 = 0
    End Sub

    Public Property Signals() As Addin.SignalOutputItem.EnumSignalType Implements Interfaces.IAddinInputSignals.Signals

#Region " Display Options "

    Public Property [Operator] As CommonShared.EnumOperatorTypes Implements Interfaces.IAddinInputComparesValuesWithOperator.Operator

    Public Property Value_1() As Double Implements Interfaces.IAddinInputComparesValuesWithOperator.Value_1

    <Display()>
    Public Property Value_2() As Double Implements Interfaces.IAddinInputComparesValuesWithOperator.Value_2

#End Region

    ''' <summary>
    ''' Value_2 is shown only when the chosen operator needs a second value. Property names other
    ''' than "Operator" produce no rules.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim rules = New Rules.DataFormDisplayRule

        Dim l_hide_fields As New List(Of String),
             l_show_fields As New List(Of String)

        Select Case PropertyName
            Case "Operator"
                l_show_fields.Add("Value_2")
                If (CommonShared.RequiresSecondValue([Operator])) Then
                    rules.ShowProperties.AddRange(l_show_fields)
                Else
                    rules.HideProperties.AddRange(l_show_fields)
                End If
        End Select

        Return rules
    End Function

End Class

<Serializable()>
Public NotInheritable Class SpreadSignalInput
    Inherits Spread_IndicatorSharedInput
    Implements garleDor.Interfaces.ISignalOptions, garleDor.Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Defaults are both signal directions and greater-than-or-equals. The target values keep their
    ''' type's default of zero until the user sets them.
    ''' </summary>
    Sub New()
        MyBase.New()
        Me.Signals = Addin.SignalOutputItem.EnumSignalType.Both_Sell_and_Buy_Signals
        Me.Operator = CommonShared.EnumOperatorTypes.Greater_Than_or_Equals
    End Sub

#Region " ISignalOptions "

    ''' <summary>
    ''' These options satisfy the signal options contract that the signal framework reads. None of
    ''' them is consulted by GetData in this file.
    ''' </summary>
    Public Property Invert_Signals() As Boolean Implements Interfaces.ISignalOptions.Invert_Signals

    Public Property Normalize_Signal() As Boolean Implements Interfaces.ISignalOptions.Normalize_Signal

    Public Property Include() As Addin.SignalOutputItem.BuySellInclusionFilter Implements Interfaces.ISignalOptions.Include

    Public Property Flag_Color() As System.Windows.Media.Color Implements Interfaces.ISignalOptions.Flag_Color

    Public Property Signals() As Addin.SignalOutputItem.EnumSignalType

#End Region

#Region " Display Options "

    ''' <summary>
    ''' Marking Operator as a display trigger ties it to GetDataFormDisplayRules. Changing it
    ''' decides whether the lower target is editable.
    ''' </summary>
    <Display(Description:="Operator used to compare singular or upper and lower ranges.", Order:=1000)>
    <Attributes.FormSeparator("Target")>
    <Attributes.FormDisplayTrigger>
    Public Property [Operator] As CommonShared.EnumOperatorTypes

    ''' <summary>
    ''' The upper target is the bound that MeetsTargets always passes to the comparison.
    ''' </summary>
    <Display(Order:=1000)>
    Public Property Upper_Target_Value() As Decimal

    ''' <summary>
    ''' The lower target is passed to the comparison as well. It is visible on the form only when
    ''' the operator needs a second bound.
    ''' </summary>
    <Display(Order:=1000)>
    Public Property Lower_Target_Value() As Decimal

    ''' <summary>
    ''' Shadows replaces the inherited Period_Color member, and the attributes keep it off both the
    ''' data form and the chart configuration.
    ''' </summary>
    <Attributes.HideFormMember()>
    <Attributes.HidesAtChartConfiguration>
    Public Shadows Property Period_Color() As System.Windows.Media.Pen

#End Region

    ''' <summary>
    ''' Declared Friend so SpreadSignal.GetData can filter each spread value. The rule itself lives
    ''' in CommonShared.CompareValues, called with the operator and both targets.
    ''' </summary>
    Friend Function MeetsTargets(value As Decimal) As Boolean
        Return CommonShared.CompareValues(value, [Operator], Upper_Target_Value, Lower_Target_Value)
    End Function

    ''' <summary>
    ''' Unlike the indicator inputs above, this ignores PropertyName and evaluates the operator on
    ''' every call. Lower_Target_Value always ends up in exactly one of the hide or show lists.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim rules = New Rules.DataFormDisplayRule

        Dim l_hide_fields As New List(Of String),
            l_show_fields As New List(Of String)

        If (CommonShared.RequiresSecondValue([Operator])) Then
            l_show_fields.AddRange({"Lower_Target_Value"})
        Else
            l_hide_fields.AddRange({"Lower_Target_Value"})
        End If

        rules.HideProperties.AddRange(l_hide_fields)
        rules.ShowProperties.AddRange(l_show_fields)

        Return rules
    End Function


End Class

<Serializable()>
Public NotInheritable Class VolumeSignalInput
    Inherits LocalSignalInputBase

    ''' <summary>
    ''' Inline initializers give the defaults here, because this class defines no constructor.
    ''' </summary>
    <Display(Description:="Specifies the type of signal to emit when conditions are met.")>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Both_Sell_and_Buy_Signals

#Region " Display Options "

    <Display(Name:="Calculate", Description:="Specifies the method used to calculate the VolumeSignal bias.")>
    <Attributes.FormSeparator("Trigger")>
    Public Property Calculation_Method As Enums.EnumMathAverageType = Enums.EnumMathAverageType.Simple

#End Region

    <Display(Description:="Specifies the which type of price level to observe.")>
    Public Property Level As DataHelper.EnumLevelAboveBelowType = DataHelper.EnumLevelAboveBelowType.Above

    ''' <summary>
    ''' The factor scales the volume comparison.
    ''' </summary>
    <Display(Description:="Specifies the factor to multiply the volume by. Example if the factor was 2, then the volume must be possibly greater that 2 times the average if setup in this manner.")>
    Public Property Factor() As Decimal
        Set(value As Decimal)
            ' Negative values are turned into Nothing, which for a Decimal is zero. So setting -3
            ' stores 0, while 0 and positive values are kept as given.
            If (value < 0) Then value = Nothing
            _Factor = value
        End Set
        Get
            Return _Factor
        End Get
    End Property
    ''' <summary>
    ''' The backing field starts at 2, which matches the example in the property description.
    ''' </summary>
    Private _Factor As Decimal = 2


    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Format placeholders are filled out of order. The factor fills "a(...x)", the level
            ' title fills "w", the calculation method title fills "t", and the signal type title
            ' fills "s". With the default factor the text reads Symbol followed by " a(2x) w(...)
            ' t(...) s(...)", and then surrounding whitespace is trimmed.
            Return (Symbol & String.Format(" a({3}x) w({1}) t({0}) s({2})", DataHelper.EnumToTitle(Calculation_Method), DataHelper.EnumToTitle(Level), DataHelper.EnumToTitle(Signals), Factor)).Trim
        End Get
    End Property

    ''' <summary>
    ''' This input overrides the base check with a constant True, without inspecting any of its
    ''' properties.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
