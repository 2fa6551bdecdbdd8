' Holds the settings for a signal that observes candles in a chosen historical window and tests
' that observation against an ATR-based or fixed size threshold. The window is given by a size and
' a shift back from the current candle, and is filtered by candle type. The observation type has a
' single option: highest point minus lowest point. ATR_Size_Selection_Method switches the ATR
' section between two modes. GetDataFormDisplayRules shows either the single fixed size or the
' dynamic ATR parameters, never both.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin.SignalOutputItem

<Serializable> _
Public NotInheritable Class ProftPotenitalYieldInput
    Inherits LocalSignalInputBase
    Implements Interfaces.IGenerateDataFormDisplayRules
    Implements Interfaces.IHistoricalDataWindowSelection

#Region " Properties & Variables "

    <Attributes.HideFormMember()>
    Public Overrides Property Include As BuySellInclusionFilter

    <Display(Description:="Specifies the type of signal to emit when conditions are met.", Order:=-998)>
    Public Property Signals As EnumSignalType = EnumSignalType.Buy_Sell

    ''' <summary>
    ''' Only one observation option exists, with value 0, so it is also the default of
    ''' Observation_Type.
    ''' </summary>
    Enum EnumYeildObservationType
        Highest_Minus_Lowest_Point = 0
    End Enum

    <Attributes.FormDisplayTrigger()>
    <Attributes.FormSeparator("Observation")>
    <Display(Description:="Determines what properties of the selected candles to evaluate.")>
    Public Property Observation_Type As EnumYeildObservationType

    <Display(Name:="Candle Type Filter", Description:="Specifies the type of candle to include in selection.")>
    Public Property Section_Type_Filter As DataHelper.BullBearBehavior3OptionAny
    Public Property Selection_Window_Size As Int32 Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
    <Display(Name:="Selection Shift", Description:="Specifies the amount to shift the candle selection in the past from the current candle.")>
    Public Property Selection_Shift As Int32 Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift

    <Attributes.FormSeparator("Conditions")>
    <Display(Description:="Specifies the observation relative to the ATR calculations.")>
    Public Property Target_Value_Operator As Abstracts.CommonShared.EnumOperatorTypes_One_Operator

    <Attributes.FormDisplayTrigger()>
    <Attributes.FormSeparator("ATR Details")>
    <Display(Description:="Specifies the method used to determine the direction size movement threshold.")>
    Public Property ATR_Size_Selection_Method As Enums.EnumATRBasedContraintSelection = Enums.EnumATRBasedContraintSelection.Use_ATR
    <Display(Description:="Specifies the method used to calculate the value.")>
    Public Property ATR_Calculation_Method As Enums.EnumMathAverageType
    <Display(Description:="Amount to adjust the ATR value by. Example : if you wanted size to be half of ATR use .5.")>
    Public Property ATR_Factor As Decimal
        Get
            Return Me._ATR_Factor
        End Get
        Set(value As Decimal)
            ' Negative factors are stored as 0, so -0.5 becomes 0; a factor of 0.5 asks for half
            ' the ATR, and the default is 1.
            If value < 0D Then value = 0D
            Me._ATR_Factor = value
        End Set
    End Property
    Private _ATR_Factor As Decimal = 1D
    <Display(Description:="In money terms, defines the size of move required to constitute an UP or DOWN movement.")>
    Public Property ATR_Absolute_Size As Decimal = 0.2D
    ''' <summary>
    ''' The minimum and maximum sizes default to zero with no clamping here; they are shown only
    ''' with the dynamic ATR methods.
    ''' </summary>
    <Display(Description:="Specifies the minimum size when using dynamic sizing such as Average True Range.")>
    Public Property ATR_Minimum_Size As Decimal
    <Display(Description:="Specifies the maximum size when using dynamic sizing such as Average True Range.")>
    Public Property ATR_Maximum_Size As Decimal
    <Display(Description:="CH = Current High , PL = Previous Low , CL = Current Low , PC = Previous Close")>
    Public Property ATR_Type As Data.HistoricalDataPoint.EnumTrueRangeType = Data.HistoricalDataPoint.EnumTrueRangeType.CH_minus_PL__CH_minus_PC__PC_minus_PL_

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

    ''' <summary>
    ''' Only a change of ATR_Size_Selection_Method produces show or hide entries; any other property
    ''' name returns an empty rule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim res As New Rules.DataFormDisplayRule
        Dim ATR_Data As New List(Of String)
        Dim ATR_Dynamic_Params As New List(Of String)
        Select Case PropertyName
            Case NameOf(Me.ATR_Size_Selection_Method)
                ATR_Data.AddRange({NameOf(Me.ATR_Absolute_Size)})
                ATR_Dynamic_Params.AddRange({NameOf(Me.ATR_Factor), NameOf(Me.ATR_Maximum_Size), NameOf(Me.ATR_Minimum_Size), NameOf(Me.ATR_Calculation_Method), NameOf(Me.ATR_Type)})
                ' Use_Static_Value shows ATR_Absolute_Size and hides the five dynamic fields;
                ' every other method, including the default Use_ATR, does the reverse.
                Select Case Me.ATR_Size_Selection_Method
                    Case Enums.EnumATRBasedContraintSelection.Use_Static_Value
                        res.HideProperties.AddRange(ATR_Dynamic_Params)
                        res.ShowProperties.AddRange(ATR_Data)
                    Case Else
                        res.HideProperties.AddRange(ATR_Data)
                        res.ShowProperties.AddRange(ATR_Dynamic_Params)
                End Select
        End Select

        Return res
    End Function

#End Region

End Class
