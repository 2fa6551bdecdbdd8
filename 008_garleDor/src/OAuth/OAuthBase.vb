Imports System.Security.Cryptography
Imports System.Text

Namespace OAuth
    ''' <summary>
    ''' OAuth 1.0 request signing (RFC 5849): time stamps, nonces, percent-encoding, the normalized
    ''' URL and parameters, the signature base string and its HMAC-SHA1 or PLAINTEXT signature.
    ''' </summary>
    <Serializable()>
    Public Class OAuthBase

        ''' <summary>
        ''' GenerateSignature handles HMACSHA1 and PLAINTEXT. RSASHA1 reaches its Case Else and
        ''' throws NotSupportedException.
        ''' </summary>
        Public Enum SignatureTypes
            HMACSHA1
            PLAINTEXT
            RSASHA1
        End Enum

        ''' <summary>One request parameter: its name (Nome) and value (Valor).</summary>
        <Serializable()>
        Public NotInheritable Class QueryParameter
            Public Property Nome As String
            Public Property Valor As String
            Public Sub New(nome As String, valor As String)
                Me.Nome = nome
                Me.Valor = valor
            End Sub
        End Class

        ''' <summary>Orders parameters by name, then by value (ordinal), as the signature needs.</summary>
        Public NotInheritable Class ParameterComparer
            Implements IComparer(Of QueryParameter)
            ''' <summary>
            ''' Names are compared first and values only break ties. Both comparisons are ordinal,
            ''' so "B" sorts before "a".
            ''' </summary>
            Public Function Compare(x As QueryParameter, y As QueryParameter) As Integer Implements IComparer(Of QueryParameter).Compare
                Dim c = String.CompareOrdinal(x.Nome, y.Nome)
                Return If(c <> 0, c, String.CompareOrdinal(x.Valor, y.Valor))
            End Function
        End Class

        ''' <summary>Seconds since 1 Jan 1970 (UTC).</summary>
        Public Shared Function GenerateTimeStamp() As String
            ' Floor drops the fraction, so 90.9 seconds after the epoch gives "90".
            Return CLng(Math.Floor((Date.UtcNow - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)).ToString
        End Function

        Public Shared Function GenerateNonce() As String
            ' The "N" format gives 32 hex digits with no hyphens, which can go into a URL
            ' unencoded.
            Return Guid.NewGuid.ToString("N")
        End Function

        ''' <summary>Percent-encodes all but the unreserved characters (A-Z a-z 0-9 - . _ ~), over UTF-8.</summary>
        Public Shared Function UrlEncode(value As String) As String
            Dim sb As New StringBuilder
            ' A null value encodes as an empty string. Work is done byte by byte over UTF-8, so
            ' "é" (bytes C3 A9) becomes "%C3%A9".
            For Each b In Encoding.UTF8.GetBytes(If(value, ""))
                Dim c = ChrW(b)
                ' The b < 128 test matters because ChrW of a byte such as C3 is a letter. Without
                ' the test, non-ASCII bytes would pass through unencoded. For example, "a b~"
                ' gives "a%20b~".
                If Char.IsLetterOrDigit(c) AndAlso b < 128 OrElse "-._~".IndexOf(c) >= 0 Then sb.Append(c) Else sb.Append("%"c).Append(b.ToString("X2"))
            Next
            Return sb.ToString
        End Function

        ''' <summary>Scheme, host, the port when it isn't the scheme's default, and path.</summary>
        Public Shared Function NormalizeURLBase(url As Uri) As String
            Return url.Scheme & "://" & url.Host & If(url.IsDefaultPort, "", ":" & url.Port) & url.AbsolutePath
        End Function

        ''' <summary>The parameters of a query string ("?a=1&amp;b=2"), as written there.</summary>
        Public Shared Function GetQueryParameters(query As String) As List(Of QueryParameter)
            Dim l As New List(Of QueryParameter)
            ' Empty segments are skipped, so "?a=1&&b" yields only a and b.
            For Each p In If(query, "").TrimStart("?"c).Split("&"c).Where(Function(s) s <> "")
                Dim i = p.IndexOf("="c)
                ' The split is at the first "=" only, so "a=b=c" gives name a and value "b=c". A
                ' segment with no "=" gets an empty value.
                l.Add(If(i < 0, New QueryParameter(p, ""), New QueryParameter(p.Substring(0, i), p.Substring(i + 1))))
            Next
            Return l
        End Function

        ''' <summary>
        ''' The signature base string: the method, the normalized URL and the sorted, encoded
        ''' parameters (the URL's own and the oauth_ ones).
        ''' </summary>
        Public Shared Function GenerateSignatureBase(url As Uri, consumerKey As String, token As String, tokenSecret As String, httpMethod As String, timeStamp As String, nonce As String, signatureType As String, ByRef normalizedUrl As String, ByRef normalizedRequestParameters As String) As String
            ' The signatureType string goes verbatim into oauth_signature_method, and no verifier
            ' is added.
            Return SignatureBase(url, consumerKey, token, httpMethod, timeStamp, nonce, signatureType, Nothing, normalizedUrl, normalizedRequestParameters)
        End Function

        Public Shared Function GenerateSignature(url As Uri, consumerKey As String, consumerSecret As String, token As String, tokenSecret As String, httpMethod As String, timeStamp As String, nonce As String, signatureType As SignatureTypes, ByRef normalizedUrl As String, ByRef normalizedRequestParameters As String) As String
            Select Case signatureType
                Case SignatureTypes.HMACSHA1
                    ' Signs the base string built with "HMAC-SHA1" as its method. This also fills
                    ' the two ByRef outputs that SignedURL uses to build the request address.
                    Return Sign(SignatureBase(url, consumerKey, token, httpMethod, timeStamp, nonce, "HMAC-SHA1", Nothing, normalizedUrl, normalizedRequestParameters), consumerSecret, tokenSecret)
                Case SignatureTypes.PLAINTEXT
                    ' PLAINTEXT builds no base string: the signature is just the encoded consumer
                    ' secret and token secret joined by "&".
                    Return UrlEncode(consumerSecret) & "&" & UrlEncode(tokenSecret)
                Case Else
                    Throw New NotSupportedException("Signature type " & signatureType.ToString & " isn't supported.")
            End Select
        End Function

        ''' <summary>The HMAC-SHA1 signature of a request that also carries the verifier (the access-token step).</summary>
        Public Shared Function GenerateSignature(url As Uri, consumerKey As String, consumerSecret As String, token As String, tokenSecret As String, httpMethod As String, timeStamp As String, nonce As String, ByRef normalizedUrl As String, ByRef normalizedRequestParameters As String, verifier As String) As String
            Return Sign(SignatureBase(url, consumerKey, token, httpMethod, timeStamp, nonce, "HMAC-SHA1", verifier, normalizedUrl, normalizedRequestParameters), consumerSecret, tokenSecret)
        End Function

        Private Shared Function SignatureBase(url As Uri, consumerKey As String, token As String, httpMethod As String, timeStamp As String, nonce As String, signatureType As String, verifier As String, ByRef normalizedUrl As String, ByRef normalizedRequestParameters As String) As String
            Dim p = GetQueryParameters(url.Query)
            p.Add(New QueryParameter("oauth_version", "1.0"))
            p.Add(New QueryParameter("oauth_nonce", nonce))
            p.Add(New QueryParameter("oauth_timestamp", timeStamp))
            p.Add(New QueryParameter("oauth_signature_method", signatureType))
            p.Add(New QueryParameter("oauth_consumer_key", consumerKey))
            ' For a String, VB's "<> Nothing" is also false for "". So an empty token, or an empty
            ' verifier on the next line, adds no parameter.
            If token <> Nothing Then p.Add(New QueryParameter("oauth_token", token))
            If verifier <> Nothing Then p.Add(New QueryParameter("oauth_verifier", verifier))
            ' Each name and value is unescaped before it is encoded, so a query that was already
            ' encoded is not encoded twice. For example, "a%20b" becomes "a b" and then "a%20b"
            ' again.
            p = p.Select(Function(q) New QueryParameter(UrlEncode(Uri.UnescapeDataString(q.Nome)), UrlEncode(Uri.UnescapeDataString(If(q.Valor, ""))))).ToList
            ' Sorting runs on the encoded forms, after the line above, so the order matches the
            ' strings that are signed.
            p.Sort(New ParameterComparer)
            normalizedUrl = NormalizeURLBase(url)
            normalizedRequestParameters = String.Join("&", p.Select(Function(q) q.Nome & "=" & q.Valor))
            Return httpMethod.ToUpperInvariant & "&" & UrlEncode(normalizedUrl) & "&" & UrlEncode(normalizedRequestParameters)
        End Function

        Private Shared Function Sign(signatureBase As String, consumerSecret As String, tokenSecret As String) As String
            ' The key is the encoded consumer secret, "&", and the encoded token secret. With no
            ' token secret, UrlEncode turns Nothing into "", so the key ends in "&". ASCII is
            ' enough because the encoded text is ASCII only.
            Using h As New HMACSHA1(Encoding.ASCII.GetBytes(UrlEncode(consumerSecret) & "&" & UrlEncode(tokenSecret)))
                ' The 20-byte SHA-1 hash becomes 28 Base64 characters. SignedURL encodes them
                ' again before putting them in the query.
                Return Convert.ToBase64String(h.ComputeHash(Encoding.ASCII.GetBytes(signatureBase)))
            End Using
        End Function

    End Class
End Namespace
