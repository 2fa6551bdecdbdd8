' Builds signed OAuth 1.0 request URLs for a broker's REST API on top of OAuthBase. The
' constructor sets the two hosts, the broker id and the consumer credentials. GetRequestTokenURL,
' GetAccessTokenRedirectURL and GetAccessTokenURL give the URLs of the token exchange against
' AltAPIHost, in that order, each later step carrying the token returned by the one before.
' GetDataResourceURL and GetRenewAccessTokenURL sign calls against APIHost with the access token.
' Each signing method takes a fresh timestamp and nonce, signs the target Uri with
' OAuthBase.GenerateSignature, and appends the same oauth_ values plus the URL-encoded signature
' to the query.
Imports System.Web
Imports garleDor.OAuthSilverLight

Namespace OAuthSilverLight
Public NotInheritable Class TradeKING_OAuth
    Inherits OAuthBase
    ''' <summary>
    ''' APIHost must keep its trailing "/", because GetDataResourceURL strips the leading slash from
    ''' the paths it appends.
    ''' </summary>
    Public Sub New()
        RequiresSecureOAuthAccessTokenURL = True
        APIHost = "https://api.tradeking.com/v1/"   'API Public Version is used for clsACCOUNT_API, clsQuote_API and clsOrder_API
        AltAPIHost = "https://developers.tradeking.com/" 'For OAuth Library.
        IsTestMode = False
        ' ByPassGetTokenProcess follows IsTestMode, so both are False here.
        ByPassGetTokenProcess = IsTestMode
        BrokerID = CStr(2)
        oauth_consumer_key = "YOUR_CONSUMER_KEY"
        oauth_consumer_secret = "YOUR_CONSUMER_SECRET"
    End Sub
    ''' <summary>
    ''' Example: "/quotes?b=2&amp;a=1" loses its leading slash and is appended to APIHost. The
    ''' resulting Uri is signed with the caller's HTTPMethod and token pair, then its own query
    ''' parameters are added after the oauth_ ones in ParameterComparer order. The URL must be
    ''' requested with that same method, because the signature covers it.
    ''' </summary>
    Public Overrides Function GetDataResourceURL(ByVal DataServicePartialPath As String, ByVal oauth_consumer_key As String, ByVal oauth_consumer_secret As String, ByVal oauth_request_token As String, ByVal oauth_token_secret As String, ByVal HTTPMethod As String) As String
        If DataServicePartialPath.StartsWith("/") Then DataServicePartialPath = DataServicePartialPath.Substring(1) 'Make sure the resource path does not start with "/" as the host already ends with one
        Dim strAPIHost = String.Format(APIHost & "{0}", DataServicePartialPath)
        Dim strRequestDataURL As New Uri(strAPIHost)
        Dim normUrl As String = Nothing
        Dim normParams As String = Nothing
        Dim verifier As String = Nothing

        '-----------------------------------------------------------GET DataResource URL with Signature-----------------------------------------------------------
        Dim oOAuth As New OAuthBase()
        ' Timestamp and nonce go into both the signature and the query, so the server can
        ' recompute the same signature.
        Dim timeStamp As String = oOAuth.GenerateTimeStamp()
        Dim nonce As String = oOAuth.GenerateNonce()
        Dim sig As String = OAuthBase.GenerateSignature(strRequestDataURL, oauth_consumer_key, oauth_consumer_secret,
                oauth_request_token, oauth_token_secret, HTTPMethod, timeStamp, nonce, normUrl, normParams, verifier)

        ' The oauth_ parameters follow the base from NormalizeURLBase. Only the signature is
        ' URL-encoded here.
        Dim data_url As String = OAuthBase.NormalizeURLBase(strRequestDataURL) & "?oauth_consumer_key=" & oauth_consumer_key & "&oauth_token=" & oauth_request_token & _
                                               "&oauth_timestamp=" & timeStamp & _
                                               "&oauth_nonce=" & nonce & _
                                               "&oauth_version=1.0" & _
                                               "&oauth_signature_method=HMAC-SHA1" & _
                                               "&oauth_signature=" & OAuthBase.UrlEncode(sig)

        '=================Start Sanitizing Query string by adding params in a Sort order=================
        Dim listParams As List(Of OAuthBase.QueryParameter) = OAuthBase.GetQueryParameters(strRequestDataURL.Query)
        listParams.Sort(New OAuthBase.ParameterComparer()) 'Ex: Sort param alphabatically or by some other order specified to make sanitization proess easier
        For Each combinedParams As OAuthBase.QueryParameter In listParams
            ' Names and values are appended as GetQueryParameters returned them, with no further
            ' encoding.
            data_url &= String.Format("&{0}={1}", combinedParams.Nome, combinedParams.Valor)
        Next
        listParams = Nothing
        '=================End Sanitizing Query string by adding params in a Sort order=================

        '-----------------------------------------------------------END GET DataResource URL with Signature-----------------------------------------------------------
        Return data_url
    End Function

    ''' <summary>
    ''' Signs a GET over the access-token endpoint using the request token, its secret and the
    ''' verifier from the user's authorisation. The verifier is sent in the query too, and the fixed
    ''' "GET" means the URL must be requested with GET.
    ''' </summary>
    Public Overrides Function GetAccessTokenURL(ByVal oauth_consumer_key As String, ByVal oauth_consumer_secret As String, ByVal oauth_request_token As String, ByVal oauth_token_secret As String, ByVal oauth_verifier As String) As String
        Dim serviceName = "oauth/access_token"
        Dim strGetAccessTokenURL As New Uri(AltAPIHost & serviceName)
        Dim normUrl As String = Nothing
        Dim normParams As String = Nothing

        '-----------------------------------------------------------GET Access Token and Secret with Signature-----------------------------------------------------------
        Dim oOAuth As New OAuthBase()
        Dim timeStamp As String = oOAuth.GenerateTimeStamp()
        Dim nonce As String = oOAuth.GenerateNonce()

        'Generate Signature for Get Access Token and Access Token Secret
        Dim sig As String = OAuthBase.GenerateSignature(strGetAccessTokenURL, oauth_consumer_key, oauth_consumer_secret,
                    oauth_request_token, oauth_token_secret, "GET", timeStamp, nonce, normUrl, normParams, oauth_verifier)

        Dim strGetAccessTokenAndSecretSig As String = AltAPIHost & serviceName & "?oauth_consumer_key=" & oauth_consumer_key & "&oauth_token=" & oauth_request_token & _
                                               "&oauth_timestamp=" & timeStamp & _
                                               "&oauth_nonce=" & nonce & _
                                               "&oauth_version=1.0" & _
                                               "&oauth_signature_method=HMAC-SHA1" & _
                                               "&oauth_verifier=" & oauth_verifier & _
                                               "&oauth_signature=" & OAuthBase.UrlEncode(sig)

        '-----------------------------------------------------------END GET Access Token and Secret with Signature-----------------------------------------------------------
        Return strGetAccessTokenAndSecretSig
    End Function

    ''' <summary>
    ''' Only the request token and a fresh Guid reach the query; the consumer key fills slot {0},
    ''' which the format string does not place. The Guid makes every redirect URL different.
    ''' </summary>
    Public Overrides Function GetAccessTokenRedirectURL(ByVal oauth_consumer_key As String, ByVal request_token As String) As String
        Return String.Format(AltAPIHost & "oauth/authorize?oauth_token={1}&r={2}", oauth_consumer_key, request_token, Guid.NewGuid.ToString)
    End Function

    ''' <summary>
    ''' The first leg: token, token secret and verifier are all Nothing, so the signature uses only
    ''' the consumer key and secret.
    ''' </summary>
    Public Overrides Function GetRequestTokenURL(ByVal oauth_consumer_key As String, ByVal oauth_consumer_secret As String) As String
        'Build URL to make call to get REQUEST TOKEN
        Dim serviceName = "oauth/request_token"
        Dim strGetRequestTokenURL As New Uri(AltAPIHost & serviceName)

        ' The callback comes from OAuthCallBack and is placed first in the query.
        Dim oauth_callback As String = OAuthCallBack
        Dim token As String = Nothing
        Dim tokenSecret As String = Nothing
        Dim normUrl As String = Nothing
        Dim normParams As String = Nothing
        Dim verifier As String = Nothing
        '---------------------------------------------------------------------------------------------------------------------
        Dim timeStamp As String = OAuthBase.GenerateTimeStamp()
        Dim nonce As String = OAuthBase.GenerateNonce()
        Dim sig As String = OAuthBase.GenerateSignature(strGetRequestTokenURL, oauth_consumer_key, oauth_consumer_secret,
                    token, tokenSecret, "GET", timeStamp, nonce, normUrl, normParams, verifier)

        Dim strGetRequestTokenSig As String = AltAPIHost & serviceName & String.Format("?oauth_callback={0}", oauth_callback) & _
                                               "&oauth_consumer_key=" & oauth_consumer_key & _
                                               "&oauth_timestamp=" & timeStamp & _
                                               "&oauth_nonce=" & nonce & _
                                               "&oauth_version=1.0" & _
                                               "&oauth_signature_method=HMAC-SHA1" & _
                                               "&oauth_signature=" & OAuthBase.UrlEncode(sig)
        ' The caller requests this URL with GET to obtain the request token.
        Return strGetRequestTokenSig
    End Function

        ''' <summary>
        ''' Unlike the other signing methods, this one uses the instance's consumer key and secret
        ''' fields rather than parameters. It signs a GET to the APIHost root with the given access
        ''' token and secret.
        ''' </summary>
        Public Overrides Function GetRenewAccessTokenURL(ByVal oauth_access_token As String, ByVal oauth_access_secret As String) As String
            Dim strQuoteDetails As New Uri(APIHost)
            Dim normParams As String = Nothing
            Dim normUrl As String = Nothing
            Dim verifier As String = Nothing
            Dim strQuoteDetailsSig As String
            Dim strDetailsWithSig As String
            '-------------------------------------------------------------WITH SIGNATURE------------------------------------------------------------

            Dim oOAuth As New OAuthBase()
            Dim timeStamp As String = oOAuth.GenerateTimeStamp()
            Dim nonce As String = oOAuth.GenerateNonce()
            strQuoteDetailsSig = OAuthBase.GenerateSignature(strQuoteDetails, oauth_consumer_key, oauth_consumer_secret, oauth_access_token, oauth_access_secret, "GET", timeStamp, nonce, normUrl, normParams, verifier)

            ' The query carries the same oauth_ values that were signed, plus the encoded
            ' signature.
            strDetailsWithSig = APIHost & "?oauth_consumer_key=" & oauth_consumer_key & "&oauth_token=" & oauth_access_token & _
                                               "&oauth_timestamp=" & timeStamp & _
                                               "&oauth_nonce=" & nonce & _
                                               "&oauth_version=1.0" & _
                                               "&oauth_signature_method=HMAC-SHA1" & _
                                               "&oauth_signature=" & oOAuth.UrlEncode(strQuoteDetailsSig)
            '-------------------------------------------------------------WITH SIGNATURE------------------------------------------------------------
            Return strDetailsWithSig
        End Function

        Public Sub SetCurrentHeader()
    End Sub
End Class
End Namespace
