Namespace Abstracts

    ''' <summary>One expiration date (with a strike) listed for an underlier's options.</summary>
    <Serializable()> Public Class OptionChainExpirationDate
        Inherits OptionChain

        ''' <summary>The date as the lists show it, e.g. "Jan 17 2015".</summary>
        Public Function GetDateDisplay() As String
            Return GetExpiration().ToString("MMM dd yyyy", Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
