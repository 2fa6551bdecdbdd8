Namespace Interfaces

    ''' <summary>
    ''' A property-extension input that reads one output value by key.
    ''' </summary>
    Public Interface IPropertyExtensionOutputValueInputType

        Property Output_Value_Key As String
    End Interface

End Namespace
