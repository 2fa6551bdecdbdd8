Namespace Data.Collections

    ''' <summary>A thread-safe list that takes only the items its constraint accepts.</summary>
    Public Class ConcurrentListWithContraints(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly _Items As New List(Of T)
        Private ReadOnly _Constraint As Func(Of T, Boolean)

        Public Sub New(Constraint As Func(Of T, Boolean))
            _Constraint = Constraint
        End Sub

        ''' <summary>Adds the item when the constraint accepts it; True when added.</summary>
        Public Function Add(item As T) As Boolean
            If _Constraint IsNot Nothing AndAlso Not _Constraint(item) Then Return False
            SyncLock _Items
                _Items.Add(item)
            End SyncLock
            Return True
        End Function

        Public Function Remove(item As T) As Boolean
            SyncLock _Items
                Return _Items.Remove(item)
            End SyncLock
        End Function

        Public Function Contains(item As T) As Boolean
            SyncLock _Items
                Return _Items.Contains(item)
            End SyncLock
        End Function

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _Items
                    Return _Items.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>Walks a copy of the items, so the loop may remove them as it goes.</summary>
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            SyncLock _Items
                Return _Items.ToList.GetEnumerator
            End SyncLock
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
