Imports garleDor.Abstracts
Imports garleDor.Data.DataContainers
Imports Xunit

' The data pools keep their items in a GSObservableCollection: while a pool is being walked
' (LoopingStart/LoopingEnd), additions wait in a queue and removals only mark until the outermost
' walk ends. (The commit itself raises its event through WPF's dispatcher, which Mono lacks.)
Public Class DataPoolTests
    <Fact>
    Public Sub ChangesMadeWhileAPoolIsWalkedWaitUntilTheOutermostWalkEnds()
        Dim pool As New GSObservableCollection
        Dim kept As New BaseAbstract, dropped As New BaseAbstract, added As New BaseAbstract
        pool.Add(kept)
        pool.Add(dropped)
        pool.LoopingStart()
        pool.LoopingStart()
        pool.Add(added)
        pool.Remove(dropped)
        Assert.True(dropped.MarkedForRemoval)
        Assert.Equal(2, pool.Count)
        Assert.True(pool.ExistByGuid(added.ItemGUID))
        pool.LoopingEnd()
        Assert.Equal({kept, dropped}, pool.ToArray)
    End Sub
End Class
