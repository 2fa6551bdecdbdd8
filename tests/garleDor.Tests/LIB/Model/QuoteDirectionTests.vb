Imports garleDor.Abstracts
Imports garleDor.Data.DataContainers
Imports Xunit

Namespace Model

    Public Class QuoteDirectionTests

        ' The pool copies each provider quote into the pooled one (UpdateIfExist); the option order
        ' grids show its dirLast, which must move with the last trade and tell the grid so.
        <Fact>
        Public Sub APooledQuoteTellsTheDirectionOfItsLastTrade()
            Dim pool As New DataPool, pooled As New Quote("MSFT") With {.lastTrade = 100D}, changed As New List(Of String)
            pool.Items.Add(pooled)
            AddHandler pooled.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
            pool.UpdateIfExist(New Quote("MSFT") With {.lastTrade = 101D})
            Assert.Equal(Quote.EnumChangeState.Increasing, pooled.dirLast)
            Assert.Contains("dirLast", changed)
            pool.UpdateIfExist(New Quote("MSFT") With {.lastTrade = 99D})
            Assert.Equal(Quote.EnumChangeState.Decreasing, pooled.dirLast)
        End Sub

    End Class

End Namespace
