' A rule that says how one field of a leg (Target) gets its value. Dependency_Type gives where it
' comes from, Dependent_Leg_Index gives which leg, Behavior gives how it follows that leg, and
' Factor scales it. Each setter stores the value and then raises NotifyChange with the property
' name, so bound views refresh. GetTaskDescription turns the three enums into readable text.
' IsValid rebuilds Errors from scratch on every call.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Namespace Abstracts
    <Serializable()>
    <Bindable(True)>
    Public Class OptionConfigurationLegRuleBase
        Inherits OptionConfigurationBase


        ''' <summary>
        ''' With the default None, the rule targets no field, and IsValid raises no error for it.
        ''' </summary>
        Public Enum EnumTarget
            None
            Symbol
            Order_Type
            Options_Type
            Quantity
            Expiration
            Strike
        End Enum
        <Bindable(True)>
        Public Property Target As EnumTarget
            Get
                Return _Target
            End Get
            Set(value As EnumTarget)
                _Target = value
                NotifyChange("Target")
            End Set
        End Property
        Private _Target As EnumTarget = EnumTarget.None

        Public Enum EnumSourceDependency
            None
            ''' <summary>
            ''' Global is bracketed because it is a Visual Basic keyword.
            ''' </summary>
            [Global]
            Independent
            Dependent
        End Enum

        <Display(Description:="Specifies where the leg behavior dependency is derived from.")>
        <Bindable(True)>
        Public Property Dependency_Type As EnumSourceDependency
            Get
                Return _Dependency_Type
            End Get
            Set(value As EnumSourceDependency)
                _Dependency_Type = value
                NotifyChange("Dependency_Type")
            End Set
        End Property
        ''' <summary>
        ''' A new rule starts with no source. That is None, not Independent.
        ''' </summary>
        Private _Dependency_Type As EnumSourceDependency = EnumSourceDependency.None


        <Display(Description:="Specifies which leg the rule is derived from. Zero based integer. This value is ignored unless source is set to dependant.")>
        <Bindable(True)>
        Public Property Dependent_Leg_Index As Integer
            Get
                Return _Dependent_Leg_Index
            End Get
            Set(value As Integer)
                _Dependent_Leg_Index = value

                NotifyChange("Dependent_Leg_Index")
            End Set
        End Property
        ''' <summary>
        ''' The index is zero based, so the default 0 refers to the first leg.
        ''' </summary>
        Private _Dependent_Leg_Index As Integer = 0

        Public Enum EnumDependencyOrderTypeBehavior
            None
            Duplicate
            Same_Action_Inverse_Type
            Inverse_Action_Same_Type
            Inverse_Action_Inverse_Type
            Equidistant
            Same_Type_Inverse_Position
            Same_Type_Same_Position
            Same_Type_Important_Lot_Same_Position
        End Enum

        <Display(Description:="Specifies how the leg will behave/set when the dependant source is changed.")>
        <Bindable(True)>
        Public Property Behavior As EnumDependencyOrderTypeBehavior
            Get
                Return _Behavior
            End Get
            Set(value As EnumDependencyOrderTypeBehavior)
                _Behavior = value

                NotifyChange("Behavior")
            End Set
        End Property
        ''' <summary>
        ''' Only Duplicate passes IsValid when the target is Expiration. The other values are not
        ''' checked here.
        ''' </summary>
        Private _Behavior As EnumDependencyOrderTypeBehavior = EnumDependencyOrderTypeBehavior.None

        <Display(Description:="Specifies how much to factor the leg value when the dependent leg value changes. This normally only applies to shares or contracts.")>
        <Bindable(True)>
        Public Property Factor As Decimal
            Get
                Return _Factor
            End Get
            Set(value As Decimal)
                _Factor = value
                NotifyChange("Factor")
            End Set
        End Property
        ''' <summary>
        ''' The factor starts at one, so a dependent value is unscaled unless Factor is changed.
        ''' </summary>
        Private _Factor As Decimal = Decimal.One

        Public Overrides Function GetTaskDescription() As String
            ' Underscores become spaces. For example, Options_Type, Dependent and
            ' Same_Action_Inverse_Type give "Options Type, Dependent, Same Action Inverse Type".
            Return String.Format("{0}, {1}, {2}", Me.Target.ToString.Replace("_", " "), Me.Dependency_Type.ToString.Replace("_", " "), Me.Behavior.ToString.Replace("_", " "))

        End Function

        Public Overrides Function IsValid() As Boolean
            ' Clearing first means HasErrors reflects only this call. Otherwise errors from an
            ' earlier check would persist after the rule was corrected.
            MyBase.Errors.Clear()
            ' Only the Symbol and Expiration targets have checks here. Every other target,
            ' including None, passes.
            Select Case Me.Target
                Case OptionConfigurationLegRuleBase.EnumTarget.Symbol
                    MyBase.Errors.Add("Currently don't support symbol targeting. All order legs must derive from the same symbol.")
                Case OptionConfigurationLegRuleBase.EnumTarget.Expiration
                    ' For example, Target Expiration with Behavior Equidistant adds an error and
                    ' returns False, while Behavior Duplicate returns True.
                    If Not Me.Behavior = EnumDependencyOrderTypeBehavior.Duplicate Then
                        MyBase.Errors.Add("Duplicate setting for Behavior is the only valid setting for this Target type.")
                    End If
            End Select

            Return Not MyBase.Errors.HasErrors
        End Function

    End Class

End Namespace
