Namespace Interfaces

    ''' <summary>
    ''' An object that allows or refuses a property-extension mapping.
    ''' </summary>
    Public Interface IHandlePropertyExtensionMapRequestValidation

        Function OnPropertyExtensionValidationAdd(p As Data.PropertyMappingReference, i As Addin.InputBase) As Boolean
        Function OnPropertyExtensionValidationRemove(p As Data.PropertyMappingReference, i As Addin.InputBase) As Boolean
    End Interface

End Namespace
