Namespace Arguments

    ''' <summary>A trading report: the accounts it covers (all with activity when empty) and who receives it.</summary>
    Public Class TradingReportRequest

        Public Property Subject As String
        ''' <summary>The IDs of the accounts covered.</summary>
        Public Property Accounts As New List(Of String)
        Public Property MailAddresses As New List(Of System.Net.Mail.MailAddress)

    End Class

End Namespace
