' Settings for the two-asset converge/diverge signal, edited in a data form. It hides base
' properties the signal does not use, such as the single Symbol, and adds two symbol/price-type
' pairs, the math and price options, and the tolerance or trailing trigger values.
' GetDataFormDisplayRules shows and hides the range and trail fields as the operator and trigger
' style change. SubTitle builds a one-line summary of the settings.
Imports System.Math
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Interfaces
Imports garleDor.Rules
Imports System.ComponentModel.DataAnnotations
<Serializable>
Public NotInheritable Class HPConvergenceDivergenceSignalInput

    'remove irrelevant properties
    Inherits LocalSignalInputBase
    Implements IGenerateDataFormDisplayRules


#Region "Base Input Properties"
    ''' <summary>
    ''' These base settings are overridden only to hide them from the form; the signal reads the two
    ''' asset symbols instead of Symbol.
    ''' </summary>
    <HideFormMember>
    Public Overrides Property Symbol As String

    <HideFormMember>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

    <HideFormMember>
    Public Overrides Property Invert_Signals As Boolean

    <HideFormMember>
    Public Overrides Property Include As SignalOutputItem.BuySellInclusionFilter

    <HideFormMember>
    Public Overrides Property Normalize_Signal As Boolean

    <HideFormMember>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
#End Region

    ''' <summary>
    ''' Defaults to Flat, the type passed to each emitted item.
    ''' </summary>
    <Display(Description:="Specifies which signal to emit once conditions are true.")>
    Public Property Signals As SignalOutputItem.EnumSignalMinimalTypes = SignalOutputItem.EnumSignalMinimalTypes.Flat

    <Display(Description:="Specifies how to calculate the asset prices to determine convergence and divergence.")>
    Public Property Calculation_Style As EnumCalcStyle = EnumCalcStyle.Asset_1_Math_Op_Asset_2

    ''' <summary>
    ''' Has no initializer, so it starts at Minus, value 0.
    ''' </summary>
    Public Property Math_Operation As EnumMathOp

    Public Property Price_Source As EnumPrice_Source = EnumPrice_Source.Percentage_Change_From_Previous_Close

    <FormSeparator("Asset 1")>
    Public Property Asset_1_Symbol As String

    Public Property Asset_1_Price_Type As CommonShared.EnumQuotePriceType

    <FormSeparator("Asset 2")>
    Public Property Asset_2_Symbol As String

    Public Property Asset_2_Price_Type As CommonShared.EnumQuotePriceType

    ''' <summary>
    ''' Marked as a display trigger; GetDataFormDisplayRules reacts to this name and to
    ''' "Tolerance_Operator".
    ''' </summary>
    <FormDisplayTrigger>
    <FormSeparator("Range")>
    Public Property Trigger_Style As EnumTriggerStyle

    <Display(Name:="Operator", Description:="Used to compare values. With trails, use 'Greater Than' types in trailing for observing ascending trails and 'Less Than' types for descending trails.")>
    <FormDisplayTrigger>
    Public Property Tolerance_Operator As CommonShared.EnumOperatorTypes = CommonShared.EnumOperatorTypes.Greater_Than

    <Display(Description:="Defines the primary tolerance range when compared to the convergence/divergence calculated by subtracting asset 1 from asset 2. Asset 1 - Asset 2 PCT gain.")>
    Public Property Tolerance_Range_1 As Decimal = 0

    <Display(Description:="Defines the secondary tolerance range when compared to the convergence/divergence calculated by subtracting asset 1 from asset 2. Asset 1 - Asset 2 PCT gain.")>
    Public Property Tolerance_Range_2 As Decimal = 0

    <Display(Description:="Value that represents the amount to trail before trade is potentially triggered.")>
    Public Property Trail_Amount As Decimal = 0

    ''' <summary>
    ''' Builds a rule only for the two trigger property names; any other name gets an empty rule.
    ''' Each branch puts a field in either the show list or the hide list, never both.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim rv As New DataFormDisplayRule

        Dim list_range_toggle As New List(Of String)
        Dim list_trail_toggle As New List(Of String)

        Select Case PropertyName

            Case "Tolerance_Operator"

                list_range_toggle.AddRange({"Tolerance_Range_2"})

                ' Tolerance_Range_2 is shown only for operators that need a second bound, matching
                ' how SubTitle formats the range.
                If CommonShared.RequiresSecondValue(Tolerance_Operator) Then
                    rv.ShowProperties.AddRange(list_range_toggle)
                Else
                    rv.HideProperties.AddRange(list_range_toggle)
                End If


            Case "Trigger_Style"

                list_range_toggle.AddRange({"Tolerance_Range_1", "Tolerance_Range_2"})
                list_trail_toggle.AddRange({"Trail_Amount"})

                ' Compares with the literal 0, which is Tolerances. Tolerances shows both ranges
                ' and hides Trail_Amount; any other style, such as Trailing_Percentage (2), does
                ' the reverse.
                Select Case Trigger_Style
                    Case 0
                        rv.HideProperties.AddRange(list_trail_toggle)
                        rv.ShowProperties.AddRange(list_range_toggle)

                    Case Else
                        rv.ShowProperties.AddRange(list_trail_toggle)
                        rv.HideProperties.AddRange(list_range_toggle)

                End Select

        End Select

        Return rv
    End Function

    ''' <summary>
    ''' Formats as "symbol : price type title".
    ''' </summary>
    Private Function GetTitle(ByVal symbol As String, ByVal price_type As CommonShared.EnumQuotePriceType) As String
        Return String.Format("{0} : {1}", symbol, (DataHelper.EnumToTitle(price_type)))
    End Function

    Public Overrides ReadOnly Property SubTitle As String
        Get

            Dim a1_title As String = GetTitle(Asset_1_Symbol, Asset_1_Price_Type)
            Dim a2_title As String = GetTitle(Asset_2_Symbol, Asset_2_Price_Type)
            Dim tolerance_string As String

            ' Two-bound operators list the smaller bound first: ranges 3 and 1 give "1 3". Other
            ' operators show only Tolerance_Range_1.
            If CommonShared.RequiresSecondValue(Tolerance_Operator) Then
                tolerance_string = Min(Tolerance_Range_1, Tolerance_Range_2) & " " & Max(Tolerance_Range_1, Tolerance_Range_2)
            Else
                tolerance_string = Tolerance_Range_1
            End If

            tolerance_string = DataHelper.EnumToTitle(Tolerance_Operator) & " " & tolerance_string

            ' Always describes the tolerance range, even when Trigger_Style is trailing.
            Return String.Format("A1 {0}  A2 {1}  When {2} ", a1_title, a2_title, tolerance_string).Trim

        End Get
    End Property

    ''' <summary>
    ''' Clears Errors before base validation, so errors from an earlier check are not carried into
    ''' this one; GetData then copies whatever is left.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        Return MyBase.IsValid
    End Function

    Public Overrides Function IsSafeRequest() As Boolean
        'always return true
        Return True
    End Function

    ''' <summary>
    ''' Implicit values 0 to 4 in declaration order; the signal uses Case labels, not these numbers.
    ''' </summary>
    Public Enum EnumMathOp As Integer
        Minus
        Plus
        Divided_By
        Multiply_By
        Absolute_Difference
    End Enum

    ''' <summary>
    ''' Explicit values make Open 0, Previous_Close 1 and Raw_Price 2, whatever the declaration
    ''' order. Raw_Price is handled by GetData's Case Else.
    ''' </summary>
    Public Enum EnumPrice_Source As Integer
        Percentage_Change_From_Open
        Raw_Price = 2
        Percentage_Change_From_Previous_Close = 1
    End Enum

    Public Enum EnumCalcStyle As Integer
        Asset_1_Math_Op_Asset_2
        Asset_2_Math_Op_Asset_1
    End Enum

    ''' <summary>
    ''' Tolerances must stay 0, because GetDataFormDisplayRules tests Trigger_Style against the
    ''' literal 0.
    ''' </summary>
    Public Enum EnumTriggerStyle As Integer
        Tolerances
        Trailing_Percentage = 2
    End Enum

End Class
