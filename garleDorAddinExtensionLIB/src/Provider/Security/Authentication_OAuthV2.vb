Namespace Provider.Security

    ''' <summary>
    ''' The sign-in of a provider that uses OAuth 2 (or names its method itself): the method and
    ''' the token endpoint and scope it uses.
    ''' </summary>
    <Serializable()> Public Class Authentication_OAuthV2 : Inherits AuthenticationInfo

        Public Sub New()
            AuthenticationMethod = EnumAuthenticationMethod.OAuthV2
        End Sub

        Public Property TokenURL As String
        Public Property Scope As String

    End Class

End Namespace
