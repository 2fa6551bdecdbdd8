Namespace Provider.Security

    ''' <summary>
    ''' How a provider signs the user in.
    ''' </summary>
    <Serializable()> Public Class AuthenticationInfo

        ''' <summary>
        ''' Each alias (NoSpecialProcess, OAuthVersion2, CustomMethod) holds the same value as the
        ''' member before it, so both names compare equal and are saved as one number.
        ''' </summary>
        Public Enum EnumAuthenticationMethod
            None = 0
            NoSpecialProcess = None
            OAuth = 1
            OAuthV2 = 2
            OAuthVersion2 = OAuthV2
            Custom = 3
            CustomMethod = Custom
        End Enum

        Public Property AuthenticationMethod As EnumAuthenticationMethod

    End Class

End Namespace
