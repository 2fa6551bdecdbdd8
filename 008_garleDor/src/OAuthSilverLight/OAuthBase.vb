Namespace OAuthSilverLight
    ''' <summary>
    ''' A broker's OAuth 1.0 keys and addresses over the signing of OAuth.OAuthBase: the
    ''' request-token, authorize, access-token and renew addresses and signed data addresses, built
    ''' on AltAPIHost (the OAuth service) and APIHost (the data service). A broker's class sets its
    ''' hosts and overrides what differs.
    ''' </summary>
    <Serializable()>
    Public Class OAuthBase
        Inherits OAuth.OAuthBase

        ''' <summary>The step of the token dance an answer belongs to.</summary>
        Public Enum EnumProcessPhase
            RequestToken
            RequestAccessToken
            RequestRefreshToken
            RequestTokens
        End Enum

        Public APIHost As String
        Public AltAPIHost As String
        Public IsTestMode As Boolean
        Public ByPassGetTokenProcess As Boolean
        Public BrokerID As String
        Public RequiresSecureOAuthAccessTokenURL As Boolean
        ''' <summary>Out of band: the user copies the verifier from the broker's page.</summary>
        Public OAuthCallBack As String = "oob"
        Public oauth_consumer_key As String
        Public oauth_consumer_secret As String
        Public oauth_token As String
        Public oauth_token_secret As String
        Public oauth_verifier As String

        Public Overridable Function GetRequestTokenURL(ByVal oauth_consumer_key As String, ByVal oauth_consumer_secret As String) As String
            Return SignedURL(AltAPIHost & "oauth/request_token?oauth_callback=" & UrlEncode(OAuthCallBack), oauth_consumer_key, oauth_consumer_secret, Nothing, Nothing, "GET", Nothing)
        End Function

        Public Overridable Function GetAccessTokenRedirectURL(ByVal oauth_consumer_key As String, ByVal request_token As String) As String
            Return AltAPIHost & "oauth/authorize?oauth_token=" & UrlEncode(request_token)
        End Function

        Public Overridable Function GetAccessTokenURL(ByVal oauth_consumer_key As String, ByVal oauth_consumer_secret As String, ByVal oauth_request_token As String, ByVal oauth_token_secret As String, ByVal oauth_verifier As String) As String
            Return SignedURL(AltAPIHost & "oauth/access_token", oauth_consumer_key, oauth_consumer_secret, oauth_request_token, oauth_token_secret, "GET", oauth_verifier)
        End Function

        ''' <summary>Renews the access token with this instance's consumer keys.</summary>
        Public Overridable Function GetRenewAccessTokenURL(ByVal oauth_access_token As String, ByVal oauth_access_secret As String) As String
            Return SignedURL(AltAPIHost & "oauth/renew_access_token", Me.oauth_consumer_key, Me.oauth_consumer_secret, oauth_access_token, oauth_access_secret, "GET", Nothing)
        End Function

        ''' <summary>A data address (a full address, or a path under APIHost) signed for the method.</summary>
        Public Overridable Function GetDataResourceURL(ByVal DataServicePartialPath As String, ByVal oauth_consumer_key As String, ByVal oauth_consumer_secret As String, ByVal oauth_request_token As String, ByVal oauth_token_secret As String, ByVal HTTPMethod As String) As String
            Dim address = If(DataServicePartialPath.StartsWith("http", StringComparison.OrdinalIgnoreCase), DataServicePartialPath, APIHost & DataServicePartialPath.TrimStart("/"c))
            Return SignedURL(address, oauth_consumer_key, oauth_consumer_secret, oauth_request_token, oauth_token_secret, HTTPMethod, Nothing)
        End Function

        ''' <summary>The address with all its parameters, the oauth_ ones and the signature in the query.</summary>
        Protected Shared Function SignedURL(address As String, consumerKey As String, consumerSecret As String, token As String, tokenSecret As String, httpMethod As String, verifier As String) As String
            Dim normalizedUrl As String = Nothing, normalizedParameters As String = Nothing
            Dim signature = GenerateSignature(New Uri(address), consumerKey, consumerSecret, token, tokenSecret, httpMethod, GenerateTimeStamp, GenerateNonce, normalizedUrl, normalizedParameters, verifier)
            Return normalizedUrl & "?" & normalizedParameters & "&oauth_signature=" & UrlEncode(signature)
        End Function

    End Class
End Namespace
