Namespace Provider

    ''' <summary>
    ''' A request for the option chain of Symbol that expires on ExpirateDate, asked of a provider directly.
    ''' </summary>
    <Serializable()> Public Class OptionsChainDirectInput : Inherits OnDemandDataProviderInput

        Public Property ExpirateDate As Date

    End Class

End Namespace
