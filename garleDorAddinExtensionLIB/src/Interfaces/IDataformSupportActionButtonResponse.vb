Namespace Interfaces

    ''' <summary>
    ''' An object that answers the ActionButton of a property.
    ''' </summary>
    Public Interface IDataformSupportActionButtonResponse

        Sub ProcessActionButton(PropertyName As String)
    End Interface

End Namespace
