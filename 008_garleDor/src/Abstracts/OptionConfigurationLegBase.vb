Imports System.ComponentModel

Namespace Abstracts
    ''' <summary>
    ''' A stock or option leg of an option strategy. Its rules (child items) bind a target of the
    ''' leg (symbol, order type, quantity ...) to a source; a target without a rule is independent.
    ''' </summary>
    <Serializable()>
    <Bindable(True)>
    Public Class OptionConfigurationLegBase
        Inherits OptionConfigurationBase

        <Bindable(True)> Public Property Use_Global_Symbol As Boolean = True
        <Bindable(True)> Public Property Replicate_Order_Leg As Boolean
        <Bindable(True)> Public Property Replicate_Count As Integer = 1
        ''' <summary>Whether the order line of this leg shows its title row and the quote grid's column header.</summary>
        <Bindable(True)> Public Property ShowHeader As Boolean = True
        <Bindable(True)> Public Property HideSymbolColumn As Boolean

        Public Function IsOption() As Boolean
            Return ConditionGroup = EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg
        End Function

        ''' <summary>
        ''' Returns the first child rule whose Target matches t. OfType skips children that are not
        ''' rules, a later rule for the same target is ignored, and Nothing comes back when none
        ''' matches.
        ''' </summary>
        Private Function GetRule(t As OptionConfigurationLegRuleBase.EnumTarget) As OptionConfigurationLegRuleBase
            Return Items.OfType(Of OptionConfigurationLegRuleBase).FirstOrDefault(Function(r) r.Target = t)
        End Function

        ''' <summary>
        ''' A missing rule gives the caller's DefaultValue; otherwise the rule's Dependency_Type
        ''' wins, even when it matches the default.
        ''' </summary>
        Public Function GetRuleSourceDependency(t As OptionConfigurationLegRuleBase.EnumTarget, DefaultValue As OptionConfigurationLegRuleBase.EnumSourceDependency) As OptionConfigurationLegRuleBase.EnumSourceDependency
            Dim r = GetRule(t)
            Return If(r Is Nothing, DefaultValue, r.Dependency_Type)
        End Function

        ''' <summary>
        ''' Like GetRuleSourceDependency, but reads the rule's Dependent_Leg_Index. The index is
        ''' passed through as stored, without a range check against the legs.
        ''' </summary>
        Public Function GetRuleDependencyIndex(t As OptionConfigurationLegRuleBase.EnumTarget, DefaultValue As Integer) As Integer
            Dim r = GetRule(t)
            Return If(r Is Nothing, DefaultValue, r.Dependent_Leg_Index)
        End Function

        ''' <summary>
        ''' Like GetRuleSourceDependency, but reads the rule's Behavior.
        ''' </summary>
        Public Function GetRuleDependencyBehavior(t As OptionConfigurationLegRuleBase.EnumTarget, DefaultValue As OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior) As OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior
            Dim r = GetRule(t)
            Return If(r Is Nothing, DefaultValue, r.Behavior)
        End Function

        ''' <summary>
        ''' A leg with no Symbol rule reports Independent. The properties below also re-run the rule
        ''' lookup on every read, so they always reflect the current children.
        ''' </summary>
        Public ReadOnly Property Symbol_Source As OptionConfigurationLegRuleBase.EnumSourceDependency
            Get
                Return GetRuleSourceDependency(OptionConfigurationLegRuleBase.EnumTarget.Symbol, OptionConfigurationLegRuleBase.EnumSourceDependency.Independent)
            End Get
        End Property

        Public ReadOnly Property Order_Type_Source As OptionConfigurationLegRuleBase.EnumSourceDependency
            Get
                Return GetRuleSourceDependency(OptionConfigurationLegRuleBase.EnumTarget.Order_Type, OptionConfigurationLegRuleBase.EnumSourceDependency.Independent)
            End Get
        End Property

        ''' <summary>
        ''' 0 here only means no rule was found. It cannot be told apart from a rule that really
        ''' points at index 0 unless Order_Type_Source is checked too.
        ''' </summary>
        Public ReadOnly Property Order_Type_Dependency_Index As Integer
            Get
                Return GetRuleDependencyIndex(OptionConfigurationLegRuleBase.EnumTarget.Order_Type, 0)
            End Get
        End Property

        ''' <summary>
        ''' A leg with no order-type rule gives None.
        ''' </summary>
        Public ReadOnly Property Order_Type_Behavior As OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior
            Get
                Return GetRuleDependencyBehavior(OptionConfigurationLegRuleBase.EnumTarget.Order_Type, OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.None)
            End Get
        End Property

        Public ReadOnly Property Quantity_Source As OptionConfigurationLegRuleBase.EnumSourceDependency
            Get
                Return GetRuleSourceDependency(OptionConfigurationLegRuleBase.EnumTarget.Quantity, OptionConfigurationLegRuleBase.EnumSourceDependency.Independent)
            End Get
        End Property

        ''' <summary>
        ''' Same fallback as Order_Type_Dependency_Index, applied to the Quantity rule.
        ''' </summary>
        Public ReadOnly Property Quantity_Dependency_Index As Integer
            Get
                Return GetRuleDependencyIndex(OptionConfigurationLegRuleBase.EnumTarget.Quantity, 0)
            End Get
        End Property

        ''' <summary>The quantity rule's factor; 1 (unscaled) without a rule.</summary>
        Public ReadOnly Property Quantity_Factor As Decimal
            Get
                ' This reads GetRule directly instead of a GetRule* helper, because Factor has no
                ' helper. For example, a rule with Factor 2 gives 2, and a leg without one gives
                ' 1.
                Dim r = GetRule(OptionConfigurationLegRuleBase.EnumTarget.Quantity)
                Return If(r Is Nothing, Decimal.One, r.Factor)
            End Get
        End Property

    End Class
End Namespace
