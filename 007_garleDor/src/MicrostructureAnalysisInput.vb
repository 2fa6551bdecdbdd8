Imports System 
Imports garleDor.Abstracts
Imports garleDor.Abstracts.CommonShared
Imports garleDor.Addin 
Imports garleDor.Enums
Imports garleDor.Data
Imports garleDor.Attributes
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Interfaces
''' <summary>
''' Settings for the candle-structure signal; window size and shift are exposed through
''' IHistoricalDataWindowSelection.
''' </summary>
<Serializable()> Public NotInheritable Class MicrostructureAnalysisInput
  Inherits LocalSignalInputBase
  Implements IHistoricalDataWindowSelection

#Region "Properties"
  ''' <summary>
  ''' Hidden from the settings form, so this value is only set in code.
  ''' </summary>
  <HideFormMember>
  Public Overrides Property Include As SignalOutputItem.BuySellInclusionFilter
    Get
      ' Plain backing-field accessor with no validation, so any filter value assigned in code is
      ' stored and returned unchanged.
      Return _Include
    End Get
    Set(value As SignalOutputItem.BuySellInclusionFilter)
      _Include = value
    End Set
  End Property
  Private _Include As SignalOutputItem.BuySellInclusionFilter
  ''' <summary>
  ''' DataAnnotations sorts fields by ascending Order, so -998 puts Signals ahead of unordered
  ''' fields on the form; it defaults to emitting both buy and sell signals.
  ''' </summary>
  <Display(Description:="Specifies the type of signal to emit when conditions are met.", Order:=-998)>
  Public Property Signals As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Buy_and_Sell_Signal


  <Display(Description:="Determines what properties of the selected candles to evaluate.")>
  <FormDisplayTrigger>
  <FormSeparator("Observation & Calculation")>
  Public Property Observation_Type As EnumObservationType
    Get
      Return _Observation_Type
    End Get
    Set(value As EnumObservationType)
      ' The observation type is stored as given, and no check ties it to the chosen
      ' Calculation_Type or Section_Type_Filter.
      _Observation_Type = value
    End Set
  End Property
  Private _Observation_Type As EnumObservationType
  Public Property Calculation_Type As EnumMathAverageType
    Get
      Return _Calculation_Type
    End Get
    Set(value As EnumMathAverageType)
      _Calculation_Type = value
    End Set
  End Property
  ''' <summary>
  ''' Left unset, this field holds the enum's zero value, as do the other enum-typed backing fields.
  ''' </summary>
  Private _Calculation_Type As EnumMathAverageType
  <Display(Description:="Specifies the type of candle to include in selection.")>
  Public Property Section_Type_Filter As DataHelper.BullBearBehavior3OptionAny
    Get
      Return _Section_Type_Filter
    End Get
    Set(value As DataHelper.BullBearBehavior3OptionAny)
      _Section_Type_Filter = value
    End Set
  End Property
  Private _Section_Type_Filter As DataHelper.BullBearBehavior3OptionAny

  ''' <summary>
  ''' An auto-property with no range check, so an unset window size reads 0 and negative sizes are
  ''' accepted here.
  ''' </summary>
  Public Property Selection_Window_Size As Integer Implements IHistoricalDataWindowSelection.Selection_Window_Size
  <Display(Name:="Selection Shift", Description:="Specifies the amount to shift the candle selection in the past from the current candle.")>
  Public Property Selection_Shift As Integer Implements IHistoricalDataWindowSelection.Selection_Shift
    Get
      ' The shift is kept in _Selection_Window_Offset, which is the only storage behind
      ' Selection_Shift despite the different name.
      Return _Selection_Window_Offset
    End Get
    Set(value As Integer)
      _Selection_Window_Offset = value
    End Set
  End Property
  Private _Selection_Window_Offset As Integer

#Region "Conditions"
  ''' <summary>
  ''' The operator and Target_Value apply together to the calculated value: with the defaults, a
  ''' 10-candle window with 4 qualifying candles gives 0.4, which fails "&gt;= 0.5", while 5 gives
  ''' 0.5 and passes.
  ''' </summary>
  <FormDisplayTrigger>
  <FormSeparator("Conditions")>
  Public Property Target_Value_Operator As EnumOperatorTypes_One_Operator = EnumOperatorTypes_One_Operator.More_Than_Or_Equal_To
  ''' <summary>
  ''' Percentage observations use fractions, so 0.5 means 50% of the window's candles.
  ''' </summary>
  <Display(Description:="The value compared against the selected set of candles' calculated value. For instance, with an observation type 'Higher Highs' with a selection set of 10 and a target value of .5. This setup would emit a signal once a group of 10 candles contain 'Higher Highs' 50% of the time.")>
  Public Property Target_Value As Decimal = 0.5

#End Region
#End Region

#Region "Inheritance"
  Public Overrides ReadOnly Property SubTitle As String
    Get
      ' The subtitle is not cached; each read calls the inherited GetAutoInputTitle again, so it
      ' follows the current settings.
      Return GetAutoInputTitle()
    End Get
  End Property


#End Region
  ''' <summary>
  ''' Returns True for every combination of these settings; nothing here is refused.
  ''' </summary>
  Public Overrides Function IsSafeRequest() As Boolean
    Return True
  End Function

#Region "Enums"
  ''' <summary>
  ''' Values are numbered implicitly from 0 in declaration order, so inserting or reordering members
  ''' changes what serialized settings map to.
  ''' </summary>
  Public Enum EnumObservationType As Integer
    ''' <summary>
    ''' As the first member this is 0, so a newly created input with no assigned Observation_Type
    ''' evaluates the body-to-full-size ratio; the last member, Higher_Body_Highs_Points_Percentage,
    ''' is 17.
    ''' </summary>
    Candle_Body_To_Full_Size_Ratio
    Candle_Body_Mid_Point_Relative_To_Full_Size
    Candle_Body_Highs_Relative_To_Full_Size
    Candle_Body_Lows_Relative_To_Full_Size
    Lower_Lows_Percentage
    Lower_Lows_Lower_Highs_Percentage
    Higher_Highs_Percentage
    Higher_Highs_Higher_Lows_Percentage
    Higher_Lows_Percentage
    Lower_Highs_Percentage
    Lower_Mid_Points_Percentage
    Higher_Mid_Points_Percentage
    Lower_Body_Mid_Points_Percentage
    Higher_Body_Mid_Points_Percentage
    Lower_Body_Lows_Points_Percentage
    Lower_Body_Highs_Points_Percentage
    Higher_Body_Lows_Points_Percentage
    Higher_Body_Highs_Points_Percentage
  End Enum
#End Region
End Class
