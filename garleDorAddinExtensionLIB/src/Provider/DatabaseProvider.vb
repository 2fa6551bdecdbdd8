Namespace Provider

    ''' <summary>
    ''' A provider of the program's database (where it keeps its data): a provider that serves no
    ''' market requests.
    ''' </summary>
    <Serializable()> Public Class DatabaseProvider : Inherits ProviderBase
    End Class

End Namespace
