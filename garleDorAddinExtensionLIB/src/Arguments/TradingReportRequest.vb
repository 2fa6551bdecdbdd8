Namespace Arguments

    ''' <summary>A trading report: the accounts it covers (all with activity when empty) and who receives it.</summary>
    Public Class TradingReportRequest

        Public Property Subject As String
        Public Property Accounts As New List(Of Abstracts.Account)
        Public Property MailAddresses As New List(Of System.Net.Mail.MailAddress)

    End Class

End Namespace
