Imports Xunit
Imports garleDor.Abstracts
Imports garleDor.Data

Namespace UI

    ''' <summary>Rules behind the data form's property mappings and the robot order model's accounts.</summary>
    Public Class RobotAndMappingRulesTests

        <Fact>
        Public Sub ABoxKeepsOneMappingPerPropertyAndSource()
            Dim box As New Global.garleDor.Addin.BoxInput
            ' The second mapping differs only in the case of its name and has the same source, so
            ' it replaces this one. The third has a different source, so it is added.
            box.UpdatePropertyMappingReference(New PropertyMappingReference With {.PropertyName = "Price", .SourceGUID = "S1"})
            Dim edited As New PropertyMappingReference With {.PropertyName = "price", .SourceGUID = "S1"}
            box.UpdatePropertyMappingReference(edited)
            box.UpdatePropertyMappingReference(New PropertyMappingReference With {.PropertyName = "Price", .SourceGUID = "S2"})

            Assert.Equal(2, box.MappedProperties.Count)
            ' The edited mapping took the first slot in place of the original instead of being
            ' appended after it.
            Assert.Same(edited, box.MappedProperties(0))
        End Sub

        <Fact>
        Public Sub OnlyAnAccountGroupMakesAGroupedOrder()
            Dim o As New Order
            Dim g As New AccountGroup("Fund")
            g.Accounts.Add(New Account("A1", "1"))
            g.Accounts.Add(New Account("A2", "1"))
            ' Loading a group makes a grouped order that holds each account of the group.
            o.LoadAccounts(g)
            Assert.True(o.IsGroupedAccount)
            Assert.Equal(2, o.Accounts.Count)

            ' Loading a single account afterwards turns the grouped state off again.
            o.LoadAccounts(New Account("A3", "1"))
            Assert.False(o.IsGroupedAccount)
        End Sub

    End Class

End Namespace
