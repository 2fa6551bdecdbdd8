' Evaluates a money-management condition for a strategy. GetData resolves one or two account IDs
' from the input's account source and asks the platform's order service for the chosen data point
' for each account. It then compares their sum, plus GetTotalFees, against the input's operator
' and values. Errors from either data request are gathered first, and if any exist they take the
' place of the comparison, so the output carries errors and no status item.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Abstracts.CommonShared

<Serializable>
Public NotInheritable Class MoneyManagement
    Inherits StrategyUtilityBase


    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Return New AddinClassInfo With {
                .Title = "[i] Portfolio Management",
                .Description = "Grants the ability to apply portfolio management to order legs by monitoring various data points such as position market value and unrealized gain.",
                .UniqueGUID = "CEA5AA57-59BA-4B3B-9609-7154DFCD1A05",
                .AddinType = AddinClassInfo.EnumAddinType.StrategyUtility,
                .QuickInfoURL = "http://docs.example/DataWarehouse/Help/Manual/05_Working_With_The_Platform/_Strategies/Strategy_Reference/Strategy_Utility/20_Money_Management.htm",
             .Version = 2,
             .Released = New Date(2015, 4, 15)
            }
        End Get
    End Property

    Public Function GetData(e As MoneyManagementInput) As StrategyUtilityOutput
        Dim output As New StrategyUtilityOutput,
            IsTrue As Boolean,
            Account_ID_1 As String = Nothing,
            Account_ID_2 As String = Nothing,
            DataRequest As New garleDor.Arguments.OrderDataPointArgument,
            Result As Response.GenericResponse(Of Boolean),
            Input_1, Input_2 As Decimal


        'Resolve Source
        Select Case e.Account_Source_Type
            ' Only Manage_Two_Accounts fills Account_ID_2; From_Order takes the account from the
            ' order this utility is attached to.
            Case MoneyManagementInput.EnumAccountSourceType.Custom_Account_ID
                Account_ID_1 = e.Custom_Account_ID
            Case MoneyManagementInput.EnumAccountSourceType.From_Order
                Account_ID_1 = e.AssociatedOrderInfo.AssociatedOrder.accountID
            Case MoneyManagementInput.EnumAccountSourceType.Manage_Single_Account
                Account_ID_1 = e.Account_1
            Case MoneyManagementInput.EnumAccountSourceType.Manage_Two_Accounts
                Account_ID_1 = e.Account_1
                Account_ID_2 = e.Account_2
        End Select

        ' Result only gathers errors from the data-point requests; its Boolean value is not used
        ' for the outcome.
        Result = New Response.GenericResponse(Of Boolean)
        DataRequest.accountID = Account_ID_1
        DataRequest.Data_Point_Type = e.Data_Point_Type
        DataRequest.AssociatedOrder = e.AssociatedOrderInfo.AssociatedOrder

        ' The same DataRequest object is reused for the second account, so its fields are
        ' reassigned below rather than a new argument being built.
        With e.garleDor.Order.GetOrderDataPoint(DataRequest)
            Input_1 = .Data
            Result.Errors.Add(.Errors)
        End With
        ' For every other source Input_2 keeps its Decimal default of zero, so the sum is just
        ' Input_1.
        If e.Account_Source_Type = MoneyManagementInput.EnumAccountSourceType.Manage_Two_Accounts Then
            DataRequest.accountID = Account_ID_2
            DataRequest.Data_Point_Type = e.Data_Point_Type
            DataRequest.AssociatedOrder = e.AssociatedOrderInfo.AssociatedOrder
            With e.garleDor.Order.GetOrderDataPoint(DataRequest)
                Input_2 = .Data
                Result.Errors.Add(.Errors)
            End With
        End If


        'Check for error resulting from the evaluation
        If Not Result.Errors.Any Then
            ' The values are summed before comparing. With two accounts whose market values are
            ' 1000 and 2500, CompareValues receives 3500 plus the fee total, checked against
            ' Value_1 and Value_2.
            IsTrue = CompareValues(Input_1 + Input_2 + e.GetTotalFees, e.Operator, e.Value_1, e.Value_2)
            output.Add(New StrategyUtilityItemStatus(IsTrue))
        Else
            ' When there is an error, no status item is added, so the caller gets only the
            ' collected errors.
            output.Errors.Add(Result.Errors)
        End If


        Return output
    End Function
End Class
