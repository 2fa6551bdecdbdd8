Namespace Interfaces

    ''' <summary>
    ''' An object that reads its own property values by name.
    ''' </summary>
    Public Interface IGetValueByName

        Function GetValueByName(MemberName As String) As Object
    End Interface

End Namespace
