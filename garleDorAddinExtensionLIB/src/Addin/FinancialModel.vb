Namespace Addin

    ''' <summary>
    ''' A financial model a solution computes: named values.
    ''' </summary>
    <Serializable()> Public Class FinancialModel

        Public Property Title As String
        Public Property Values As New Dictionary(Of String, Decimal)

    End Class

End Namespace
