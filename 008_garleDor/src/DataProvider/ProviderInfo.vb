Namespace DataProvider
''' <summary>
''' What the login hands on about one chosen provider: its id (BrokerID, the provider's ProviderID),
''' the OAuth keys and tokens it got, when (Ticks), whether it is the primary broker, and the
''' trading password some brokers ask for.
''' </summary>
<Serializable>
Public NotInheritable Class ProviderInfo
    Public BrokerID As String
    Public IsPrimary As Boolean
    Public Ticks As Long
    Public oauth_consumer_key As String
    Public oauth_consumer_secret As String
    Public oauth_token As String
    Public oauth_token_secret As String
    Public oauth_verifier As String
    Public TK_TradingPassword As String
End Class
End Namespace
