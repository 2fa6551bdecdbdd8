Namespace Interfaces

    ''' <summary>
    ''' An object that changes a separator of its data form (title, folding).
    ''' </summary>
    Public Interface IDataFormAltersFormSeparator

        Sub ProcessAltersFormSeparator(p As Reflection.PropertyInfo, s As Attributes.FormSeparatorAttribute)
    End Interface

End Namespace
