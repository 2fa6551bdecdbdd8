Namespace Abstracts

    ''' <summary>The root of the option chain types: what kind of instrument the chain lists.</summary>
    <Serializable()> Public Class OptionChainSuperBase
        Inherits SubscriptionObject

        Public Enum EnumType
            [Option]
        End Enum

        Public Property InstrumentType As EnumType = EnumType.Option

        ''' <summary>The underlier whose chain this is.</summary>
        Public Property symbol As String
        Public Property expirationYear As Integer
        Public Property expirationMonth As Integer
        Public Property expirationDay As Integer

        Public Function GetExpiration() As DateTime
            If expirationYear = 0 Then Return Nothing
            Return New DateTime(expirationYear, expirationMonth, expirationDay)
        End Function

        Public Sub SetExpiration(d As DateTime)
            expirationYear = d.Year
            expirationMonth = d.Month
            expirationDay = d.Day
        End Sub

    End Class

End Namespace
