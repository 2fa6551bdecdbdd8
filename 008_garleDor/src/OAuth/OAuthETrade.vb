' Provides a holder for the pieces of an OAuth signature base, and an OAuthBase subclass that
' builds the signature base from one such holder instead of ten separate arguments. The caller
' fills the holder's public fields, then calls GenerateSignatureBase, which passes them on to the
' inherited overload.
Imports System.Web

Namespace OAuth

    ''' <summary>
    '''     small data transfer object to hold data upon passing over to oauth functions
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SignatureBaseOptions

#Region "ATRIBUTES"

        ''' <summary>
        ''' Each field maps to one parameter of the inherited GenerateSignatureBase. None is checked
        ''' here, so a Nothing field reaches the base method unchanged.
        ''' </summary>
        Public consumerKey As String

        Public httpMethod As String

        Public nonce As String

        Public normalizedRequestParameters As String

        Public normalizedUrl As String

        Public signatureType As String

        Public timeStamp As String

        Public token As String

        Public tokenSecret As String

        Public url As Uri

#End Region

    End Class

#Region "CLASS ETradeOAuth"

    ''' <summary>
    '''     Etrade OAuth Provider...
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EtradeOAuth
        Inherits OAuthBase

#Region "THREAD_SENSITIVE"

        ''' <summary>
        '''     step 1
        ''' </summary>
        ''' <param name="e"></param>
        ''' <returns></returns>
        Public Function RequestToken(ByRef e As SignatureBaseOptions) As String
            Return True
        End Function

        ''' <summary>
        '''     step 2 
        ''' </summary>
        ''' <param name="e"></param>
        ''' <returns></returns>
        Public Function AuthorizeConsumerApplication(ByRef e As SignatureBaseOptions) As String
            Return True
        End Function

        ''' <summary>
        '''     step 3 
        ''' </summary>
        ''' <param name="e"></param>
        ''' <returns></returns>
        Public Overloads Function GenerateSignatureBase(ByRef e As SignatureBaseOptions) As String
            ' Arguments are passed positionally, so their order must match the base overload's
            ' parameters, with signatureType placed before normalizedUrl and
            ' normalizedRequestParameters. Although e is ByRef, this method does not assign to it.
            Return GenerateSignatureBase(e.url, e.consumerKey,
                                         e.token,
                                         e.tokenSecret, e.httpMethod,
                                         e.timeStamp, e.nonce,
                                         e.signatureType,
                                         e.normalizedUrl,
                                         e.normalizedRequestParameters)
        End Function

#End Region

    End Class

#End Region

End Namespace
