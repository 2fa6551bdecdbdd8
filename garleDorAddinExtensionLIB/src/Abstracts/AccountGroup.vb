Namespace Abstracts

    ''' <summary>A named group of accounts that orders can be placed to together; account lists and selectors hold it as an account.</summary>
    <Serializable()> Public Class AccountGroup
        Inherits Account

        Public Property Accounts As New List(Of Account)

        ''' <summary>How many accounts the group holds (the read-only column of the groups grid).</summary>
        Public ReadOnly Property AccountsInGroup As Integer
            Get
                Return If(Accounts Is Nothing, 0, Accounts.Count)
            End Get
        End Property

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

        ''' <summary>The groups grid shows a group's title and its number of accounts, not the account fields it inherits.</summary>
        Public Overrides Function GetDefaultColumns() As List(Of String)
            Return New List(Of String) From {"Title", "AccountsInGroup"}
        End Function

        ''' <summary>Saved with its accounts, so the groups store keeps which accounts each group holds.</summary>
        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            x.Add(SaveItems("Accounts", Accounts))
            Return x
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            Accounts = If(e.Element("Accounts") Is Nothing, New List(Of Account), e.Element("Accounts").Elements.Select(Function(a) Loaded(New Account, a)).ToList)
        End Sub

        Public Function HasAccounts() As Boolean
            Return Accounts IsNot Nothing AndAlso Accounts.Count > 0
        End Function

    End Class

End Namespace
