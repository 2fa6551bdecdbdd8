Namespace Abstracts

    ''' <summary>A quote of a top list (most active, top gainers ...) with its place in the list.</summary>
    <Serializable()> Public Class EquityTopListQuote
        Inherits Quote

        Public Property Rank As Integer

    End Class

End Namespace
