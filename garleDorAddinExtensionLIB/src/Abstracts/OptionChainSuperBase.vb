Namespace Abstracts

    ''' <summary>The root of the option chain types: what kind of instrument the chain lists.</summary>
    <Serializable()> Public Class OptionChainSuperBase
        Inherits SubscriptionObject

        Public Enum EnumType
            [Option]
        End Enum

        Public Property InstrumentType As EnumType = EnumType.Option

    End Class

End Namespace
