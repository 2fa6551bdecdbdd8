Namespace Abstracts

    ''' <summary>A trading account of a broker.</summary>
    <Serializable()> Public Class Account
        Inherits AccountBase
        Implements IEqualityComparer(Of Account)

        Public Sub New()
        End Sub

        Public Sub New(accountID As String, BrokerID As String)
            Me.accountID = accountID
            Me.BrokerID = BrokerID
        End Sub

        ''' <summary>As a comparer of account lists: the same account number at the same broker, whatever copy holds it.</summary>
        Public Overloads Function Equals(x As Account, y As Account) As Boolean Implements IEqualityComparer(Of Account).Equals
            If x Is Nothing OrElse y Is Nothing Then Return x Is y
            Return CommonShared.StringEquals(x.accountID, y.accountID) AndAlso CommonShared.StringEquals(x.BrokerID, y.BrokerID)
        End Function

        Public Overloads Function GetHashCode(obj As Account) As Integer Implements IEqualityComparer(Of Account).GetHashCode
            If obj Is Nothing Then Return 0
            Return If(obj.accountID, "").ToUpperInvariant.GetHashCode
        End Function

    End Class

End Namespace
