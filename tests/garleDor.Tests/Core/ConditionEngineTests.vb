Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Core
Imports Xunit

' ConditionApplication runs a group's enabled children in Priority order and joins their results
' by their operators (here And); a child whose behaviour is Parent_Disable_Sibling decides its
' group alone once it holds. (TimeNow children read the master's clock on the live route.)
Public Class ConditionEngineTests
    <Fact>
    Public Sub AFailedAndChildFailsTheGroupUnlessAPassingChildDisablesItsSiblings()
        Dim conditions As New ConditionApplication(New MasterApplication)
        Dim holds As New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.TimeNow, .Value1 = "00:00:00", .BooleanOperator = CommonShared.EnumBooleanOperatorTypes.And, .Priority = 0}
        Dim never As New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.TimeNow, .Value1 = "00:00:00", .Value2 = "00:00:00", .BooleanOperator = CommonShared.EnumBooleanOperatorTypes.And, .Priority = 1}
        Dim route = AddInDataApplication.EnumDataSourceRoute.LIVE

        Assert.False(conditions.GetConditionStatus(New MarketConditonRequestArgument({holds, never}, Nothing, route, Nothing, Nothing)).Valid)

        holds.ConditionValidateBehavior = MarketCondition.EnumValidationBehavior.Parent_Disable_Sibling
        Assert.True(conditions.GetConditionStatus(New MarketConditonRequestArgument({holds, never}, Nothing, route, Nothing, Nothing)).Valid)
        Assert.False(never.IsEnabled)
    End Sub
End Class
