Namespace Abstracts

    ''' <summary>A named group of accounts that orders can be placed to together; account lists and selectors hold it as an account.</summary>
    <Serializable()> Public Class AccountGroup
        Inherits Account

        Public Property Accounts As New List(Of Account)

        Public Sub New()
            TradingContextType = EnumTradingContextType.AccountGroup
        End Sub

        Public Sub New(Title As String)
            Me.New()
            Me.Title = Title
        End Sub

        ''' <summary>A group has no broker or number of its own: its row is its ItemGUID, which its store keeps.</summary>
        Public Overrides ReadOnly Property RowID As String
            Get
                Return ItemGUID
            End Get
        End Property

        ''' <summary>Tells every binding on this group that all of its properties may have changed (an empty property name).</summary>
        Public Sub NotifyGlobalChange()
            NotifyChange(String.Empty)
        End Sub

        Public Function HasAccounts() As Boolean
            Return Accounts IsNot Nothing AndAlso Accounts.Count > 0
        End Function

    End Class

End Namespace
