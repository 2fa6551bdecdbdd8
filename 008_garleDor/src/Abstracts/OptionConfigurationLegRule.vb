' Sealed rule types for option legs and stock legs. Each one's constructor sets its own
' ConditionGroup value. IsValid adds nothing and defers to the base, so both rule kinds are
' checked by the same Target and Behavior rules.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Namespace Abstracts

    <Serializable()>
    <Bindable(True)>
    Public NotInheritable Class OptionConfigurationLegOptionRule
        Inherits OptionConfigurationLegRuleBase

        Public Sub New()
            MyBase.New
            Me.ConditionGroup = EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg_Rule
        End Sub

        ''' <summary>
        ''' The result and the Errors list come entirely from the base check. Errors is cleared on
        ''' every call.
        ''' </summary>
        Public Overrides Function IsValid() As Boolean

            Return MyBase.IsValid()


        End Function

    End Class

    <Serializable()>
    <Bindable(True)>
    Public NotInheritable Class OptionConfigurationLegStockRule
        Inherits OptionConfigurationLegRuleBase

        Public Sub New()
            MyBase.New
            Me.ConditionGroup = EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg_Rule
        End Sub

        ''' <summary>
        ''' The stock rule is validated exactly like the option rule.
        ''' </summary>
        Public Overrides Function IsValid() As Boolean


            Return MyBase.IsValid()

        End Function
    End Class
End Namespace
