Namespace Abstracts

    <Serializable()> Public Class EquityTopListQuote
        Inherits Quote

    End Class

End Namespace
