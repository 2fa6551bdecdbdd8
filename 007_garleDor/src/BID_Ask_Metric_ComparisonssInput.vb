' Holds the settings for the bid/ask comparison strategy: which quote metric to compute, how to
' compare it against one or two thresholds, and which signal to emit on a match.
' GetDataFormDisplayRules lets the data form show or hide Value_2 as Operator changes.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes

<Serializable()>
Public NotInheritable Class BID_Ask_Metric_ComparisonssInput
    Inherits Addin.QuoteSignalInput
    Implements Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' The strategy's GetData switches on each member. A new member therefore needs a matching Case
    ''' there, or the Double metric keeps its default of zero.
    ''' </summary>
    Public Enum EnumCriteria
        BID_Over_ASK_Size_Ratio
        ASK_Over_BID_Size_Ratio
        BID_Minus_ASK_Spread
        BID_Minus_ASK_Spread_Absolute
        BID_Size_Ratio
        ASK_Size_Ratio
        BID_Minus_ASK_Size_Spread
        BID_Minus_ASK_Size_Spread_Absolute
    End Enum

    <Display(Description:="Specifies the type of signal to emit when target asset's criteria matches the symbols' criteria. Example: Symbols: MSFT, FB , GOOG ; Target MSFT. This denotes if the MSFT's criteria is the {BEST, WORST, Etc} of the symbols then this signals a Buy or Sell.")> Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Buy

    Public Overrides Property Symbol As String

    <Display(Description:="Specifies the source of determining the Bid / ASK activity and or performance.")> <FormDisplayTriggerAttribute()> Public Property Source As EnumCriteria

    ''' <summary>
    ''' Value_1 is the only threshold for single-value operators. Value_2 is the second bound for
    ''' operators where RequiresSecondValue is true.
    ''' </summary>
    <FormSeparatorAttribute()> <FormDisplayTriggerAttribute()> Public Property [Operator] As Abstracts.CommonShared.EnumOperatorTypes = Abstracts.CommonShared.EnumOperatorTypes.Equals
    Public Property Value_1 As Double
    Public Property Value_2 As Double

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetAutoInputTitle()
        End Get
    End Property


    ''' <summary>
    ''' Only "Operator" produces a rule. Source also carries FormDisplayTrigger, but it falls
    ''' through to an empty rule, so nothing is shown or hidden for it.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim returns As New Rules.DataFormDisplayRule
        Dim rules As New List(Of String)

        Dim ShowOnlyIfTrue As New List(Of String)

        Select Case PropertyName

            Case "Operator"
                ShowOnlyIfTrue.Add("Value_2")
                ' This reads the current Operator value, so the rule reflects the selection at the
                ' moment the form asks.
                If Abstracts.CommonShared.RequiresSecondValue([Operator]) Then
                    returns.ShowProperties.AddRange(ShowOnlyIfTrue)
                Else
                    returns.HideProperties.AddRange(ShowOnlyIfTrue)
                End If
        End Select

        Return returns
    End Function

End Class
