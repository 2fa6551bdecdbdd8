Namespace OAuthSilverLight
    ''' <summary>E*Trade's OAuth 1.0 addresses: its service host and its authorize page.</summary>
    <Serializable()>
    Public NotInheritable Class Etrade_OAuthBase
        Inherits OAuthBase

        ''' <summary>
        ''' Both hosts are the same address, so the base's OAuth addresses and data addresses use
        ''' one host.
        ''' </summary>
        Public Sub New()
            APIHost = "https://etws.etrade.com/"
            AltAPIHost = "https://etws.etrade.com/"
        End Sub

        ''' <summary>
        ''' Replaces the base authorize address; both values are encoded into the key and token
        ''' query fields.
        ''' </summary>
        Public Overrides Function GetAccessTokenRedirectURL(ByVal oauth_consumer_key As String, ByVal request_token As String) As String
            Return String.Format("https://us.etrade.com/e/t/etws/authorize?key={0}&token={1}", UrlEncode(oauth_consumer_key), UrlEncode(request_token))
        End Function
    End Class
End Namespace
