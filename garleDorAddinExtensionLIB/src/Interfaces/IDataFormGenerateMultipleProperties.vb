Namespace Interfaces

    ''' <summary>
    ''' An object that expands a property into several data-form rows (the settings of a solution it
    ''' holds); the rows bind through the object itself (IDataFormAlternateDataBindingSource).
    ''' </summary>
    Public Interface IDataFormGenerateMultipleProperties : Inherits IDataFormAlternateDataBindingSource
        Function GenerateMultipleProperties(p As Reflection.PropertyInfo) As List(Of Data.PropertyInfoShell)
    End Interface

End Namespace
