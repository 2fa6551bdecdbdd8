' Holds the settings for a sell utility and drives which of its fields the data form shows. Mode
' decides whether Total_Amount is visible, and Only_Target_Specific_Symbol decides whether Symbol
' is visible. Both are form-display triggers whose names GetDataFormDisplayRules matches, and
' validation is left to the base class.
Imports garleDor.Data.HistQuoteDataBaseRequest
Imports System.ComponentModel.DataAnnotations


<Serializable()>
Public NotInheritable Class Sell_Manager_SimpleInput
	Inherits Addin.StrategyUtilityInput
    Implements Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Members are 0, 2 and 3, and the unnumbered last member follows as 4.
    ''' </summary>
    Enum EnumActivityMode
        Sell_Remaining_Per_Associated_Order = 0
        Sell_Percentage_Per_Associated_Order = 2
        Sell_Specific_Amount_Per_Associated_Order = 3
        Sell_Remaining_Per_Current_Position_With_Same_Symbol
    End Enum
    <Attributes.FormDisplayTrigger()>
    <Display(Description:="Specifies the price type that set limit price.")>
	Public Property Mode As EnumActivityMode

    ''' <summary>
    ''' Read as a fraction in percentage mode, where 0.25 means 25%, and as money units in
    ''' specific-amount mode; the default is 0.5.
    ''' </summary>
    <Display(Description:="Specifies the amount to sell in percentage or money units. Percentage amount should be expressed as decimals. 25% would equal .25")>
    Public Property Total_Amount As Decimal = 0.5D
    <Display(Name:="Disassociate With Original Order")>
    Public Property Disassociate_With_Orignal_Order As Boolean
    ''' <summary>
    ''' Will only target order with specific symbol
    ''' </summary>
    <Attributes.FormDisplayTrigger>
    <Display(Description:="Directs the symbol selector to target orders of a specific symbol.")>
    Public Property Only_Target_Specific_Symbol As Boolean

    ''' <summary>
    ''' Unlike Interval and Time_Span, this is not hidden by attribute; its visibility comes from
    ''' the Only_Target_Specific_Symbol rule.
    ''' </summary>
    Public Overrides Property Symbol As String

    ''' <summary>
    ''' Returns an empty rule for any property name other than the two triggers. Both remaining
    ''' modes hide Total_Amount, while the percentage and specific-amount modes show it.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim result As New Rules.DataFormDisplayRule
        Dim xTradeAtMarket As New List(Of String)
        Dim xShowSymbol As New List(Of String)

        Select Case PropertyName
            Case NameOf(Mode)

                xShowSymbol.AddRange(New String() {NameOf(Total_Amount)})
                Select Case Mode

                    Case EnumActivityMode.Sell_Percentage_Per_Associated_Order 'Percentage
                        result.ShowProperties.AddRange(xShowSymbol)

                    Case EnumActivityMode.Sell_Remaining_Per_Associated_Order, EnumActivityMode.Sell_Remaining_Per_Current_Position_With_Same_Symbol
                        result.HideProperties.AddRange(xShowSymbol)


                    Case EnumActivityMode.Sell_Specific_Amount_Per_Associated_Order
                        result.ShowProperties.AddRange(xShowSymbol)
                End Select

            Case NameOf(Only_Target_Specific_Symbol)

                ' Despite the list's name, it holds only Symbol, which is shown when the flag is
                ' set and hidden otherwise.
                xTradeAtMarket.AddRange(New String() {NameOf(Symbol)})
                If Only_Target_Specific_Symbol Then

                    result.ShowProperties.AddRange(xTradeAtMarket)
                Else
                    result.HideProperties.AddRange(xTradeAtMarket)

                End If
        End Select
        Return result
    End Function

#Region "Forget properties"

    <Attributes.HideFormMember()>
    Public Overrides Property Interval As EnumBarInterval
    <Attributes.HideFormMember()>
    Public Overrides Property Time_Span As EnumBarTimeSpan
#End Region


    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetAutoInputTitle()
        End Get
    End Property

    ''' <summary>
    ''' Returns True unconditionally.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function


    Public Overrides Function IsValid() As Boolean
        Return MyBase.IsValid
    End Function

End Class
