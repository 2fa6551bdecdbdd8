Imports garleDor.Abstracts
Imports Xunit

Namespace Model

    Public Class AccountsAndNewsTests

        ' AccountGroupRelation splits the offered accounts into "in the group" and "available" with
        ' Intersect/Except and New Account as comparer, while the group holds copies.
        <Fact>
        Public Sub GroupMembershipMatchesCopiesByBrokerAndNumber()
            Dim a1 As New Account("A1", "7"), a2 As New Account("A2", "7"), other As New Account("A1", "9")
            Dim group As New AccountGroup("Desk")
            group.Accounts.Add(CType(a1.Copy, Account))
            Dim offered As New List(Of Account) From {a1, a2, other}
            Dim inGroup = offered.Intersect(group.Accounts, New Account).ToList
            Dim outOfGroup = offered.Except(inGroup, New Account).ToList
            Assert.Equal({a1}, inGroup)
            Assert.Equal({a2, other}, outOfGroup)
            Assert.Equal(AccountSuperBase.EnumTradingContextType.AccountGroup, group.TradingContextType)
        End Sub

        ' The groups store (AccountApplication.SaveData / LoadAndStoreData) keeps each group's accounts.
        <Fact>
        Public Sub AGroupComesBackFromItsStoreWithItsAccounts()
            Dim group As New AccountGroup("Desk")
            group.Accounts.Add(New Account("A1", "7"))
            group.Accounts.Add(New Account("A2", "9"))
            Dim loaded As New AccountGroup()
            loaded.Load(group.Save)
            Assert.Equal("Desk", loaded.Title)
            Assert.Equal(group.ItemGUID, loaded.ItemGUID)
            Assert.Equal(2, loaded.AccountsInGroup)
            Assert.Equal({"A1|7", "A2|9"}, loaded.Accounts.Select(Function(a) a.accountID & "|" & a.BrokerID))
        End Sub

        ' A saved account selection (AccountSelector.SaveLayout) finds the account again in a list
        ' fetched anew; a group is found by its stored GUID.
        <Fact>
        Public Sub RowIDSurvivesANewAccountList()
            Dim saved = New Account("A1", "7").RowID
            Assert.Equal(saved, New Account("A1", "7").RowID)
            Assert.NotEqual(saved, New Account("A1", "9").RowID)
            Dim group As New AccountGroup("Desk")
            Assert.Equal(group.ItemGUID, group.RowID)
        End Sub

        ' gsTT_News_Plus restores the last node by GUID and removes a node from whichever parent holds it.
        <Fact>
        Public Sub NewsTreeFindsNodesAndTheirParents()
            Dim root As New NewsSourceNavigation With {.Title = "ROOT"}
            Dim category As New NewsSourceNavigation With {.Title = "Markets"}
            Dim source As New NewsSourceNavigation With {.Title = "Feed"}
            root.Add(category)
            category.Add(source)
            Assert.Same(source, root.Find(source.ItemGUID))
            Assert.Same(root, root.Find(root.ItemGUID))
            Assert.Null(root.Find("missing"))
            Assert.Same(category, root.FindParent(root, source.ItemGUID))
            Assert.Same(root, root.FindParent(root, category.ItemGUID))
            Assert.Null(root.FindParent(root, root.ItemGUID))
        End Sub

        ' The news store (NewsApplication.SaveItems, LoadItems) keeps the tree and the keywords; a
        ' stored source is downloaded again once its disc copy is stale, the root (dated ahead) never.
        <Fact>
        Public Sub TheNewsStoreKeepsTheTreeAndTheKeywords()
            Dim root As New NewsSourceNavigation With {.NavigationType = NewsSourceNavigation.EnumType.ROOT}
            Dim feed As New NewsSourceNavigation With {.NavigationType = NewsSourceNavigation.EnumType.Node, .NewsSourceGUID = "S1"}
            root.Add(New NewsSourceNavigation With {.Title = "Market News"})
            root.Items(0).Add(feed)
            Dim tree As New NewsSourceNavigation
            tree.Load(root.Save)
            Assert.Equal("Market News", tree.FindParent(tree, feed.ItemGUID).Title)
            Assert.Equal(NewsSourceNavigation.EnumType.Link, tree.Find(feed.ItemGUID).NavigationType)

            Dim source As New NewsSource("My News", "http://127.0.0.1/rss") With {.IsUpdated = True}
            source.Keywords.Add(New KeyWord With {.Word = "beat", .Weight = 2})
            source.TimeStampLastUpdated()
            Dim stored As New NewsSource
            stored.Load(source.Save)
            Assert.Equal(2, stored.Keywords.Single(Function(k) k.Word = "beat").Weight)
            Assert.False(stored.IsUpdated OrElse stored.RequiresUpdate)
            stored.LastUpdated = Now.AddHours(-5)
            Assert.True(stored.RequiresUpdate)
            Assert.False(New NewsSource With {.LastUpdated = Now.AddYears(200)}.RequiresUpdate)
        End Sub

    End Class

End Namespace
