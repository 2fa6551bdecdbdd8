' Emits a signal when a weighted share of child strategies that are currently true satisfies a
' comparison. Weighted_StrategiesInput holds the comparison operator, its one or two bounds and
' the signal type, and drives the form so the second bound shows only for operators that need it.
' Weighted_Strategies.GetData filters sources by each one's weighting behavior. It then scores
' each kept source 1 for true or 0 for false with its weight, averages the scores and compares the
' result.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes

<Serializable>
Public NotInheritable Class Weighted_StrategiesInput
    Inherits LocalDataMiningInputBase
    Implements Interfaces.IGenerateDataFormDisplayRules
    Implements Interfaces.IProcessAddinsThatSupportStrategyWeighting

    ''' <summary>
    ''' Defaults to signalling Buy_Long_Open when the weighted score is at least 0.7; the fields are
    ''' set directly rather than through the constraining setters, and both defaults lie within 0 to
    ''' 1.
    ''' </summary>
    Public Sub New()
        Signals = Addin.SignalOutputItem.EnumSignalType.Buy_Long_Open
        [Operator] = Abstracts.CommonShared.EnumOperatorTypes.GreaterThan_Or_Equal_To
        _Value_1 = 0.7D
        _Value_2 = 1D
    End Sub

    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule _
        Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        ' Only a change to Operator produces a rule, which toggles Value_2's visibility according
        ' to RequiresSecondValue; any other property name returns an empty rule.
        Dim buffer As New garleDor.Rules.DataFormDisplayRule
        Select Case PropertyName
            Case NameOf([Operator])
                buffer.AddToogleType(NameOf(Value_2), Global.garleDor.Abstracts.CommonShared.RequiresSecondValue(Me.Operator))
        End Select
        Return buffer
    End Function
    Private _Signals As garleDor.Addin.SignalOutputItem.EnumSignalType
    <Display(Description:="Specifies the type of signal to emit when metrics are met")>
    <FormSeparator("Signals")>
    Public Property Signals() As garleDor.Addin.SignalOutputItem.EnumSignalType
        Get
            Return _Signals
        End Get
        Set(ByVal value As garleDor.Addin.SignalOutputItem.EnumSignalType)
            _Signals = value
        End Set
    End Property
    <FormDisplayTrigger>
    Public Property [Operator] As Abstracts.CommonShared.EnumOperatorTypes
    '8.0.6.20919
    Private _Value_1 As Decimal
    Public Property Value_1 As Decimal
        Get
            Return _Value_1
        End Get
        Set(value As Decimal)
            ' Both bounds are passed through Constrain with limits 0 and 1, the same range as a
            ' weighted average of 0 and 1 scores.
            _Value_1 = DataHelper.Constrain(value, 0, 1)
        End Set
    End Property
    Private _Value_2 As Decimal
    Public Property Value_2 As Decimal
        Get
            Return _Value_2
        End Get
        Set(value As Decimal)
            _Value_2 = DataHelper.Constrain(value, 0, 1)
        End Set
    End Property
    Public Overrides ReadOnly Property SubTitle() As String
        Get
            Return Me.GetAutoInputTitle()
        End Get
    End Property
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Accepts any number of children from one up; the children's condition types are not checked
    ''' here.
    ''' </summary>
    Public Overrides Function Validate(ByVal s As Abstracts.MarketCondition) As Abstracts.Errors
        Dim buffer As New Abstracts.Errors
        If s.Items.Count = 0 Then buffer.Add("Must have at least one child strategy.")
        Return buffer
    End Function
End Class
<Serializable>
Public NotInheritable Class Weighted_Strategies
    Inherits LocalDataMinerBase


    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim buffer As New Addin.AddinClassInfo
            '7.0.0.20331
            With buffer
                .Title = "[i] Weighted Strategies"
                .Description = "Signals based on the weighting of multiple strategies."
                .UniqueGUID = "810ECEE2-7204-482C-9B49-FCABA60E3624"
                .AddinType = Addin.AddinClassInfo.EnumAddinType.DataMiners
                .Released = New Date(2017, 6, 15)
            End With
            Return buffer
        End Get
    End Property


    Public Function GetData(e As Weighted_StrategiesInput) As Addin.DataMinerOutput
        Dim buffer As New Addin.DataMinerOutput
        If Not e.IsValid Then
            buffer.Errors.Add(e.Errors)
            If Not buffer.Errors.HasErrors Then
                buffer.Errors.Add("Check input")
            End If
            Return buffer
        End If
        If e.DataSource IsNot Nothing AndAlso e.DataSource.Any Then
            ' Each kept source becomes a pair of score and weight, with a weight of 1 when the
            ' source has no input settings.
            Dim strategies = (From d In e.DataSource
                              Where DetermineBasedOnBehaviour(d)
                              Select New Tuple(Of Integer, Decimal)(
                              CInt(IIf(d.ConditionStatus.HasErrors, 0, 1)), 'Signal false values to = 0 which yields 1 signal true(1) 0 signal false as per requirements
                              If(d.Input Is Nothing, 1D, d.Input.Addin_Weighting))).ToList
            ' For a weighted mean, sources that are true with weight 2, true with weight 1 and
            ' false with weight 1 give (2+1+0)/4 = 0.75, which meets the default of at least 0.7.
            Dim result = DataHelper.WeightedAverage(
                strategies.Select(Function(x) Convert.ToDouble(x.Item1)).ToList,
                strategies.Select(Function(x) Convert.ToDouble(x.Item2)).ToList)

            If Abstracts.CommonShared.CompareValues(result,
                                                    e.Operator,
                                                    e.Value_1,
                                                    e.Value_2) Then
                ' The signal carries the score as its value and the current clock time, not a date
                ' from the data.
                buffer.Data.Add(New Addin.SignalOutputItem(
                                                    result,
                                                    Now(),
                                                    e.Signals))
            Else
                buffer.Errors.Add("Weighted target value not met.")
            End If
        Else
            buffer.Errors.Add("No Data to examine")
        End If
        Return buffer
    End Function


    ''' <summary>
    ''' Decides whether a source takes part. A source set to Include_With_True_Signal counts only
    ''' while it is true, so it can raise the score but never lower it. A source set to
    ''' Include_With_False_Signal counts only while it is false and can only lower the score.
    ''' Sources without input settings, or with any other behavior, always count.
    ''' </summary>
    Private Function DetermineBasedOnBehaviour(item As Addin.DataMiningSource) As Boolean
        If item.Input Is Nothing Then Return True
        Select Case item.Input.Addin_Weighting_Behavior
            Case Interfaces.EnumAddin_Weighting_Behavior.Include_With_True_Signal
                Return Not item.ConditionStatus.Errors.HasErrors
            Case Interfaces.EnumAddin_Weighting_Behavior.Include_With_False_Signal
                Return item.ConditionStatus.Errors.HasErrors
            Case Else
                Return True
        End Select
    End Function

End Class
