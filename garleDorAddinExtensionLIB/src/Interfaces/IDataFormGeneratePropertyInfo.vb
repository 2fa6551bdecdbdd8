Namespace Interfaces

    ''' <summary>
    ''' An object that makes the row description of a generated data-form property by name.
    ''' </summary>
    Public Interface IDataFormGeneratePropertyInfo
        Function GeneratePropertyInfo(p As String) As Data.PropertyInfoShell
    End Interface

End Namespace
