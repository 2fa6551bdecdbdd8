Namespace Interfaces

    ''' <summary>
    ''' An object that supplies the choices of a GeneratesCustomListOnDataForm property (key, display text).
    ''' </summary>
    Public Interface ICreateCustomDataFormList

        Function GetCustomDataFormList(PropertyName As String) As List(Of KeyValuePair(Of String, String))
    End Interface

End Namespace
