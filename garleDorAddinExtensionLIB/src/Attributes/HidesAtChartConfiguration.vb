Namespace Attributes

    ''' <summary>
    ''' Keeps a property off the data form when the input is configured for a chart.
    ''' The usage name is HidesAtChartConfigurationAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class HidesAtChartConfiguration : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class HidesAtChartConfigurationAttribute : Inherits HidesAtChartConfiguration
    End Class

End Namespace
