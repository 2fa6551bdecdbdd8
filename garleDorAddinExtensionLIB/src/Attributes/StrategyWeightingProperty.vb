Namespace Attributes

    ''' <summary>
    ''' A property that weighs a condition inside a weighting data miner: the symbol selector's form
    ''' leaves it out; the indicator configuration, when asked for weighting, shows only such properties.
    ''' The usage name is StrategyWeightingPropertyAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class StrategyWeightingProperty : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class StrategyWeightingPropertyAttribute : Inherits StrategyWeightingProperty
    End Class

End Namespace
