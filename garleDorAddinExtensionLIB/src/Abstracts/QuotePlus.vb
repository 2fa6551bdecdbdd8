Namespace Abstracts

    ''' <summary>A quote with a display title, read from a market view list element.</summary>
    <Serializable()> Public Class QuotePlus
        Inherits Quote

        Public Property Title As String

        Public Sub New()
        End Sub

        Public Sub New(e As XElement)
            Load(e)
        End Sub

    End Class

End Namespace
