Namespace Attributes

    ''' <summary>
    ''' Keeps a property out of the values the back-test optimiser varies.
    ''' The usage name is OptimizationDeniedAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class OptimizationDenied : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class OptimizationDeniedAttribute : Inherits OptimizationDenied
    End Class

End Namespace
