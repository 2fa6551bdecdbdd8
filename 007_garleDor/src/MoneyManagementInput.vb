' Holds the user-editable settings for the money-management utility and controls how its settings
' form behaves. Account_Source_Type decides which account fields matter, and Data_Point_Type picks
' the value fetched per account. Operator with Value_1 and Value_2 defines the comparison that
' MoneyManagement.GetData performs. When either trigger property changes, GetDataFormDisplayRules
' tells the form which dependent fields to show or hide, and SubTitle summarises the setup for
' display.
Imports garleDor.Abstracts
Imports garleDor.Abstracts.CommonShared
Imports garleDor.Addin
Imports garleDor.Addin.AddInOrderApplication
Imports garleDor.Attributes
Imports garleDor.Interfaces
Imports garleDor.Rules
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Data.HistQuoteDataBaseRequest

<Serializable>
Public NotInheritable Class MoneyManagementInput
    Inherits StrategyUtilityInput
    Implements IGenerateDataFormDisplayRules

    ''' <summary>
    ''' GetData reads this value to pick account IDs, and GetDataFormDisplayRules reads it to pick
    ''' visible fields; only Manage_Two_Accounts uses Account_2.
    ''' </summary>
    Public Enum EnumAccountSourceType
        From_Order
        Custom_Account_ID
        Manage_Single_Account
        Manage_Two_Accounts
    End Enum

    Public Overrides Function GetIconName(info As AddinClassInfo) As String
        Return "Addin_MoneyManagement.png"
    End Function

    ''' <summary>
    ''' These bar-related members are hidden from the form, but Symbol is still prepended to
    ''' SubTitle.
    ''' </summary>
    <HideFormMember> Public Overrides Property Symbol As String
    <HideFormMember> Public Overrides Property Interval As EnumBarInterval
    <HideFormMember> Public Overrides Property Time_Span As EnumBarTimeSpan

    ''' <summary>
    ''' GetDataFormDisplayRules handles this property's name, showing or hiding the account fields
    ''' that depend on the chosen source.
    ''' </summary>
    <FormDisplayTrigger>
    <Display(Description:="Specifies the source of the account ID")>
    Public Property Account_Source_Type As EnumAccountSourceType
    Public Property Custom_Account_ID As String
    <DisplayAsAccountList> Public Property Account_1 As String
    <DisplayAsAccountList> Public Property Account_2 As String

    <Display(Description:="Specifies the type of data point to compare values against.")>
    Public Property Data_Point_Type As EnumOrderDatPointType = EnumOrderDatPointType.Market_Value

    <FormDisplayTrigger>
    Public Property [Operator] As EnumOperatorTypes

    ''' <summary>
    ''' Value_2 is shown on the form and included in SubTitle only when RequiresSecondValue is true
    ''' for the chosen Operator.
    ''' </summary>
    Public Property Value_1 As Double
    Public Property Value_2 As Double


    Public Overrides ReadOnly Property SubTitle() As String
        Get
            ' Value_2 is joined to Value_1 with a comma only when the operator needs two values;
            ' Trim removes the trailing space, and also the leading one when Symbol is empty.
            Return Symbol & String.Format(" A({0}) B({1}) C({2}) ",
                                          DataHelper.EnumToTitle([Data_Point_Type]), DataHelper.EnumToTitle([Operator]),
                                          If(RequiresSecondValue([Operator]), Value_1 & ", " & Value_2, Value_1)).Trim
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Builds show and hide lists for the property that just changed; any name other than the two
    ''' handled here returns a rule with no entries.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim result As New DataFormDisplayRule,
            propertiesToShow As New List(Of String),
            propertiesToHide As New List(Of String)

        Select Case PropertyName
            Case NameOf([Operator])
                propertiesToHide.Add(NameOf(Value_2))

                ' propertiesToHide is reused here as the list of affected fields, so Value_2 goes
                ' into ShowProperties or HideProperties depending on the operator.
                If CommonShared.RequiresSecondValue([Operator]) Then
                    result.ShowProperties.AddRange(propertiesToHide)
                Else
                    result.HideProperties.AddRange(propertiesToHide)
                End If

            Case NameOf(Account_Source_Type)
                ' Custom_Account_ID is placed in the hide list first, and each branch then adds
                ' the account fields for its source; for example, Manage_Single_Account shows
                ' Account_1 and hides Account_2.
                propertiesToHide.Add(NameOf(Custom_Account_ID))

                Select Case Account_Source_Type
                    Case EnumAccountSourceType.Custom_Account_ID
                        propertiesToShow.Add(NameOf(Custom_Account_ID))
                        propertiesToHide.Add(NameOf(Account_1))
                        propertiesToHide.Add(NameOf(Account_2))
                    Case EnumAccountSourceType.From_Order
                        propertiesToHide.Add(NameOf(Custom_Account_ID))
                        propertiesToHide.Add(NameOf(Account_1))
                        propertiesToHide.Add(NameOf(Account_2))
                    Case EnumAccountSourceType.Manage_Single_Account
                        propertiesToHide.Add(NameOf(Custom_Account_ID))
                        propertiesToShow.Add(NameOf(Account_1))
                        propertiesToHide.Add(NameOf(Account_2))
                    Case EnumAccountSourceType.Manage_Two_Accounts
                        propertiesToHide.Add(NameOf(Custom_Account_ID))
                        propertiesToShow.Add(NameOf(Account_1))
                        propertiesToShow.Add(NameOf(Account_2))
                End Select

                ' Both lists are copied into the rule only after the source branch has filled
                ' them.
                result.ShowProperties.AddRange(propertiesToShow)
                result.HideProperties.AddRange(propertiesToHide)

        End Select

        Return result
    End Function

    ''' <summary>
    ''' GetData adds this fee total to the summed data points before comparing; being Friend, it is
    ''' callable only from within this assembly.
    ''' </summary>
    Friend Function GetTotalFees() As Decimal
        Return 0
    End Function
End Class
