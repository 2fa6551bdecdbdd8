' Holds the user-editable settings for a sell routine and exposes them to a data form through
' Display and form-layout attributes. Mode is marked as a display trigger, and
' GetDataFormDisplayRules answers for that property name with which dependent fields to show or
' hide; here only Total_Amount depends on it. Interval and Time_Span from the base input are kept
' off the form, and SubTitle comes from a base-class helper.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes
Imports garleDor.Data

<System.Serializable()>
 Public NotInheritable Class Sell_ManagerInput
     Inherits Addin.StrategyUtilityInput
     Implements Interfaces.IGenerateDataFormDisplayRules

    Public Sub New()

        MyBase.New()
    End Sub

    Private _Symbol As String
    Public Overrides Property Symbol As String
        Get
            Return _Symbol
        End Get
        Set(value As String)
            _Symbol = value
        End Set
    End Property

    Private _Deactive_Associated_Leg As Boolean
    <Display(Description:="Disables order leg from further actions. Yet it will continue to process child orders. Suggested setting is 'True'.", Name:="Deactivate Order Leg")>
    Public Property Deactive_Associated_Leg As Boolean
        Get
            Return _Deactive_Associated_Leg
        End Get
        Set(value As Boolean)
            _Deactive_Associated_Leg = value
        End Set
    End Property

    ''' <summary>
    ''' Values are explicit and skip 1. Because the class is Serializable, stored settings can carry
    ''' these integers, so renumbering would change what existing stored values decode to.
    ''' </summary>
    Public Enum EnumActivityMode As Integer
        Sell_Remaining_Per_Associated_Order = 0
        Sell_Percentage_Per_Associated_Order = 2
        Sell_Specific_Amount_Per_Associated_Order = 3

        Close_All_Positions_Per_Account = 4
        Close_All_Winners_Per_Account = 5
        Close_All_Losers_Per_Account = 6

        Close_Long_Shares_Per_Account = 7
        Close_Short_Shares_Per_Account = 8
    End Enum


    Private _Mode As EnumActivityMode
    ''' <summary>
    ''' GetDataFormDisplayRules handles the name "Mode", so changing this value decides whether
    ''' Total_Amount is offered.
    ''' </summary>
    <FormDisplayTrigger()>
    <Display(Description:="Specifies the price type that set limit price.")>
    Public Property Mode As EnumActivityMode
        Get
            Return _Mode
        End Get
        Set(value As EnumActivityMode)
            _Mode = value
        End Set
    End Property

    Private _Total_Amount As Decimal
    ''' <summary>
    ''' Percentages are fractions, so selling a quarter of a position is entered as 0.25, not 25.
    ''' </summary>
    <Display(Description:="Specifies the amount to sell in percentage or money units. Percentage amount should be expressed as decimals. 25% would equal .25")>
    Public Property Total_Amount As Decimal
        Get
            Return _Total_Amount
        End Get
        Set(value As Decimal)
            _Total_Amount = value
        End Set
    End Property

    ''' <summary>
    ''' The option defaults below start as True, so a newly created input has them all enabled until
    ''' the user changes them.
    ''' </summary>
    Private _Convert_To_Market_Order As Boolean = True
    <FormSeparatorAttribute("Options")>
    <Display(Description:="Converts order to market order and will also ignore custom triggers if TRUE.")>
    Public Property Convert_To_Market_Order As Boolean
        Get
            Return _Convert_To_Market_Order
        End Get
        Set(value As Boolean)
            _Convert_To_Market_Order = value
        End Set
    End Property


    Private _Close_After_Sell As Boolean = True
    <Display(Description:="Cancels or closes root order if any orders were sold and selling is complete.")>
    Public Property Close_After_Sell As Boolean
        Get
            Return _Close_After_Sell
        End Get
        Set(value As Boolean)
            _Close_After_Sell = value
        End Set
    End Property

    Private _Sell_Remaining_If_Partially_Filled As Boolean = True
    <Display(Description:="Overrides 'Sell Percentage' and 'Sell Specific Amount' modes if entry order was partially filled.")>
    Public Property Sell_Remaining_If_Partially_Filled As Boolean
        Get
            Return _Sell_Remaining_If_Partially_Filled
        End Get
        Set(value As Boolean)
            _Sell_Remaining_If_Partially_Filled = value
        End Set
    End Property

    Private _Leave_Active_if_Partial_Fills_Exist As Boolean = True
    <Display(Description:="Specifies that sell program will continue to run until all partial orders are filled.")>
    Public Property Leave_Active_if_Partial_Fills_Exist As Boolean
        Get
            Return _Leave_Active_if_Partial_Fills_Exist
        End Get
        Set(value As Boolean)
            _Leave_Active_if_Partial_Fills_Exist = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new rule object on each call. Any property name other than "Mode" returns it with
    ''' both lists empty, meaning no visibility change.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim Rules As New Rules.DataFormDisplayRule
        Dim ShowProperties As New List(Of String)
        Dim HideProperties As New List(Of String)

        Select Case PropertyName
            Case "Mode"

                ' The local list only gathers the dependent field names. It is copied into either
                ' the show list or the hide list of the result depending on Mode.
                HideProperties.AddRange({"Total_Amount"})

                ' For example, Sell_Percentage_Per_Associated_Order (2) shows Total_Amount.
                ' Sell_Remaining_Per_Associated_Order (0) or Close_All_Winners_Per_Account (5)
                ' hide it, because those modes take no amount.
                Select Case Mode
                    Case EnumActivityMode.Sell_Percentage_Per_Associated_Order
                        Rules.ShowProperties.AddRange(HideProperties)
                    Case EnumActivityMode.Sell_Specific_Amount_Per_Associated_Order
                        Rules.ShowProperties.AddRange(HideProperties)
                    Case Else
                        Rules.HideProperties.AddRange(HideProperties)
                End Select

        End Select

        Return Rules

    End Function

    ''' <summary>
    ''' Bar interval and time span settings are hidden from the form.
    ''' </summary>
    <HideFormMember>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval

    <HideFormMember>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan


    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The subtitle is produced by the base helper rather than from this class's own
            ' fields.
            Return GetAutoInputTitle()
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        ' Always reports true, with no check based on Mode or amount.
        Return True
    End Function

    Public Overrides Function IsValid() As Boolean
        ' Adds no checks of its own, so a zero or out-of-range Total_Amount is not rejected here.
        Return MyBase.IsValid()
    End Function
End Class
