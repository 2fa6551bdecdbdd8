' Two sealed leg types share OptionConfigurationLegBase. Each one's constructor stamps
' ConditionGroup with its own leg value, so option legs and stock legs can be told apart. The
' option leg adds three read-only groups of views, for strike, expiration and option type. In each
' group, the source, dependent leg index and behavior come from the base rule helpers. Each call
' passes the matching EnumTarget along with Independent, 0 or None.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Xml.Serialization
Namespace Abstracts


    <Serializable()>
    <Bindable(True)>
    Public NotInheritable Class OptionConfigurationLegOption
        Inherits OptionConfigurationLegBase

        ''' <summary>
        ''' The constructor tags the instance as an option leg. Code that reads ConditionGroup
        ''' relies on this value rather than on the runtime type.
        ''' </summary>
        Public Sub New()
            Me.ConditionGroup = EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg
        End Sub


        ''' <summary>
        ''' The strike views ask the base helpers about the rule whose target is Strike. None of
        ''' these properties has a setter, so the values can only change through the leg's rules.
        ''' </summary>
        Public ReadOnly Property Strike_Source As OptionConfigurationLegRuleBase.EnumSourceDependency
            Get
                Return Me.GetRuleSourceDependency(OptionConfigurationLegRuleBase.EnumTarget.Strike, OptionConfigurationLegRuleBase.EnumSourceDependency.Independent)
            End Get
        End Property
        Public ReadOnly Property Strike_Dependency_Index As Integer
            Get
                Return Me.GetRuleDependencyIndex(OptionConfigurationLegRuleBase.EnumTarget.Strike, 0)
            End Get
        End Property
        Public ReadOnly Property Strike_Behavior As OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior
            Get
                Return Me.GetRuleDependencyBehavior(OptionConfigurationLegRuleBase.EnumTarget.Strike, OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.None)
            End Get
        End Property

        ''' <summary>
        ''' The expiration views use the same pattern with the Expiration target. A rule base with
        ''' that target only passes validation when its behavior is Duplicate.
        ''' </summary>
        Public ReadOnly Property Expiration_Source As OptionConfigurationLegRuleBase.EnumSourceDependency
            Get
                Return Me.GetRuleSourceDependency(OptionConfigurationLegRuleBase.EnumTarget.Expiration, OptionConfigurationLegRuleBase.EnumSourceDependency.Independent)
            End Get
        End Property
        Public ReadOnly Property Expiration_Dependency_Index As Integer
            Get
                Return Me.GetRuleDependencyIndex(OptionConfigurationLegRuleBase.EnumTarget.Expiration, 0)
            End Get
        End Property
        Public ReadOnly Property Expiration_Behavior As OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior
            Get
                Return Me.GetRuleDependencyBehavior(OptionConfigurationLegRuleBase.EnumTarget.Expiration, OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.None)
            End Get
        End Property

        ''' <summary>
        ''' The option type views use the Options_Type target. The second argument, Independent, 0
        ''' or None, is the same across all three groups.
        ''' </summary>
        Public ReadOnly Property Options_Type_Source As OptionConfigurationLegRuleBase.EnumSourceDependency
            Get
                Return Me.GetRuleSourceDependency(OptionConfigurationLegRuleBase.EnumTarget.Options_Type, OptionConfigurationLegRuleBase.EnumSourceDependency.Independent)
            End Get
        End Property
        Public ReadOnly Property Options_Type_Dependency_Index As Integer
            Get
                Return Me.GetRuleDependencyIndex(OptionConfigurationLegRuleBase.EnumTarget.Options_Type, 0)
            End Get
        End Property
        Public ReadOnly Property Options_Type_Behavior As OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior
            Get
                Return Me.GetRuleDependencyBehavior(OptionConfigurationLegRuleBase.EnumTarget.Options_Type, OptionConfigurationLegRuleBase.EnumDependencyOrderTypeBehavior.None)
            End Get
        End Property

    End Class

    <Serializable()>
    <Bindable(True)>
    Public NotInheritable Class OptionConfigurationLegStock
        Inherits OptionConfigurationLegBase


        Public Sub New()
            ' The base constructor runs first, so the ConditionGroup assignment below overwrites
            ' whatever the base may have set.
            MyBase.New
            Me.ConditionGroup = EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg
        End Sub

    End Class

End Namespace
