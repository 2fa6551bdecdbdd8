Namespace Abstracts

    ''' <summary>A named group of accounts that orders can be placed to together.</summary>
    <Serializable()> Public Class AccountGroup
        Inherits AccountSuperBase

        Public Property Title As String
        Public Property Accounts As New List(Of Account)

        Public ReadOnly Property DisplayName As String
            Get
                Return Title
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(Title As String)
            Me.Title = Title
        End Sub

        Public Function HasAccounts() As Boolean
            Return Accounts IsNot Nothing AndAlso Accounts.Count > 0
        End Function

    End Class

End Namespace
