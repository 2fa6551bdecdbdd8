Namespace Data

    ''' <summary>
    ''' A data-binding source over named settings kept as text in a dictionary, for inputs whose
    ''' settings are generated at run time; Item(name) reads and writes the entry and notifies bound views.
    ''' </summary>
    Public Class GenericSettingsBindingSource
        Inherits Abstracts.SuperBaseAbstract

        Private ReadOnly _Settings As IDictionary(Of String, String)

        Public Sub New(Settings As IDictionary(Of String, String))
            _Settings = Settings
        End Sub

        Default Public Property Item(Name As String) As String
            Get
                Dim v As String = Nothing
                If Name IsNot Nothing AndAlso _Settings.TryGetValue(Name, v) Then Return v
                Return Nothing
            End Get
            Set(value As String)
                _Settings(Name) = value
                NotifyChange("Item[]")
            End Set
        End Property

    End Class

End Namespace
