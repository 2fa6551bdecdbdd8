Namespace Abstracts

    ''' <summary>An account as listed: number, description, broker; and the local practice account's rules.</summary>
    <Serializable()> Public Class AccountBase
        Inherits AccountSuperBase

        Public Property accountDesc As String
        Public Property Title As String

        ''' <summary>How lists show the account: its title, else its description, else its number.</summary>
        Public ReadOnly Property DisplayName As String
            Get
                If Not String.IsNullOrEmpty(Title) Then Return Title
                If Not String.IsNullOrEmpty(accountDesc) Then Return accountDesc
                Return accountID
            End Get
        End Property

        ''' <summary>Account selectors (plain combo boxes) show an account or group by its DisplayName.</summary>
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

        ''' <summary>An account's row is its broker and number, which stay the same when the broker's list is fetched again or a layout is opened in a later session.</summary>
        Public Overrides ReadOnly Property RowID As String
            Get
                Return BrokerID & "|" & accountID
            End Get
        End Property

        Public Function IsPracticeAccount() As Boolean
            Return OrderBase.IsPracticeAccount(accountID)
        End Function

        Public Shared Function IsPracticeAccount(accountID As String) As Boolean
            Return OrderBase.IsPracticeAccount(accountID)
        End Function

        Public Shared Function GetPracticeAccountIDShared() As String
            Return OrderBase.GetPracticeAccountIDShared()
        End Function

        Public Shared Function GetPracticeAccountIDShared(index As Integer) As String
            Return OrderBase.GetPracticeAccountIDShared(index)
        End Function

        Public Function GetPracticeAccountID() As String
            Return GetPracticeAccountIDShared()
        End Function

        Public Property accountName As String
        ''' <summary>Cash or margin, as the broker names it.</summary>
        Public Property marginLevel As String
        Public Property netAccountValue As Decimal

    End Class

End Namespace
