' Groups user, provider list and credentials, each created upfront so none starts as Nothing.
Imports garleDor.DataProvider

Namespace Abstracts
<Serializable>
Public NotInheritable Class LoginInfo

    Public User As Member = New Member
    Public ProvidersInfo As New List(Of ProviderInfo)
    Public AccountInfo As New LoginCredentials
End Class
End Namespace
