' Keeps an observable collection consistent while it is being walked or changed, by deferring
' edits that arrive while it is busy. Add queues items and Remove marks them whenever an add,
' remove or counted loop is in progress; CommitChanges later drains the queue, removes the marked
' items, and raises CollectionChangedEndUpdate on the WPF dispatcher. Callers that iterate bracket
' the work with LoopingStart and LoopingEnd so that commits wait until the outermost loop
' finishes.
Imports garleDor.Abstracts
Imports SylaTro.Collections.Advanced
Imports System.Collections.Specialized

Namespace Data.DataContainers
    <Serializable>
    Public Class GSObservableCollection(Of T As {BaseAbstract})
        Inherits MTObservableCollection(Of T)
        Implements IDisposable, System.Windows.IWeakEventListener

        Private _Adding As Boolean
        Private _Looping As Boolean
        Private _Removing As Boolean

        Private _ItemsAdding As System.Collections.Concurrent.ConcurrentQueue(Of T)
        Private CommittingChanges As Boolean
        Public Event CollectionChangedEndUpdate(sender As Object, e As NotifyCollectionChangedEventArgs)
        ''' <summary>
        ''' Set by Remove or MarkForRemovalByGUID; CommitChanges reads it to decide whether to sweep
        ''' out marked items.
        ''' </summary>
        Private ItemMarkedForRemoval As Boolean


        Public Sub ForLoopSafe(f As Action(Of T))
            ForLoopSafeHelper(Me.Items, f)
        End Sub

        Public Sub ForLoopSafeForRemoval(f As Action(Of T))
            ForLoopSafeHelper(Me.Items, f, True)
        End Sub

        Public Sub ForLoopParallelSafe(f As Action(Of T))
            ForLoopParallelSafeHelper(Me.Items, f)
        End Sub


        Public Function IsBusy() As Boolean
            Return _Adding OrElse _Looping OrElse _Removing
        End Function


        ''' <summary>
        ''' Created lazily on first use. CommitChanges reads the backing field instead, so an empty
        ''' commit never allocates a queue.
        ''' </summary>
        Private Property ItemsAdding As System.Collections.Concurrent.ConcurrentQueue(Of T)
            Get
                If _ItemsAdding Is Nothing Then
                    _ItemsAdding = New System.Collections.Concurrent.ConcurrentQueue(Of T)
                End If
                Return _ItemsAdding
            End Get
            Set(value As System.Collections.Concurrent.ConcurrentQueue(Of T))
                _ItemsAdding = value
            End Set
        End Property

        Public Sub CommitChanges()
            ' Guards against re-entry, for example when an event raised by a base add leads back
            ' into CommitChanges.
            If CommittingChanges Then Return
            CommittingChanges = True
            Dim Committed As Boolean = False
            If _ItemsAdding IsNot Nothing AndAlso _ItemsAdding.Count > 0 Then
                Dim tmp As T = Nothing
                ' Stops early once the collection is disposed. An item whose add throws is dropped
                ' and the loop moves on.
                Do Until _ItemsAdding.Count = 0 OrElse disposedValue
                    Try
                        If _ItemsAdding.TryDequeue(tmp) Then
                            _AddItem(tmp)
                        End If
                    Catch
                    End Try
                Loop
                Committed = True
            End If
            If ItemMarkedForRemoval Then
                Committed = True
                RemoveAllMarkedForRemoval()
            End If
            CommittingChanges = False
            ' The end-update event fires only when the queue held items or a removal was pending,
            ' so a commit with nothing to do raises nothing.
            If Committed Then NotifyEndUpdate()
        End Sub

        Public Sub RemoveAllMarkedForRemoval()
            Try
                Try
                    ' ToList takes a snapshot first, so removing items does not change the
                    ' sequence being enumerated.
                    Me.Items.Where(Function(o) o?.MarkedForRemoval).ToList.ForEach(AddressOf _RemoveItem)
                    ItemMarkedForRemoval = False
                Catch
                    ' If the sweep fails partway, the flag is recomputed so that any leftover
                    ' marked items are retried on the next commit.
                    ItemMarkedForRemoval = Me.Items.Any(Function(o) o?.MarkedForRemoval)
                End Try
            Catch
            End Try
        End Sub

        Public Sub MarkForRemovalByGUID(ItemGUID As String)
            Try
                Try
                    ' Only marks the items; they leave the collection at the next CommitChanges.
                    ' The flag is set even when no GUID matched.
                    Me.Items.Where(Function(o) o?.ItemGUID = ItemGUID).ToList.ForEach(Sub(o) o.MarkForRemoval)
                    ItemMarkedForRemoval = True
                Catch
                End Try
            Catch
            End Try
        End Sub

        Public Function Exist(e As T) As Boolean
            ' Also searches the pending queue, so an item that was enqueued but not yet committed
            ' already counts as present.
            Return ItemsAdding.Any(Function(o) o?.IsTheSame(e)) OrElse Me.Items.Any(Function(o) o?.IsTheSame(e))
        End Function

        Public Function ExistByGuid(ItemGUID As String) As Boolean
            Return ItemsAdding.Any(Function(o) o IsNot Nothing AndAlso StringEquals(o.ItemGUID, ItemGUID)) OrElse Me.Items.Any(Function(o) o IsNot Nothing AndAlso StringEquals(o.ItemGUID, ItemGUID))
        End Function

        Public Shadows Sub Add(O As T)
            If IsBusy() Then
                ItemsAdding.Enqueue(O)
            Else
                ' Holding _Adding during the base add makes any Add that re-enters from a change
                ' handler go to the queue; CommitChanges then flushes that queue.
                _Adding = True
                Try
                    _AddItem(O)
                Catch
                End Try
                _Adding = False
                CommitChanges()
            End If
        End Sub

        Public Shadows Sub RemoveAt(e As Integer)
            Try
                ' Goes straight to the base, bypassing deferral. A failing index, such as one out
                ' of range, is ignored.
                MyBase.RemoveAt(e)
            Catch

            End Try
        End Sub

        Public Shadows Sub Remove(e As T)
            Dim blnBusy As Boolean = IsBusy()
            If blnBusy Then
                e.MarkForRemoval()
                ItemMarkedForRemoval = True
            Else
                _Removing = True
                Try
                    MyBase.Remove(e)
                Catch
                    ' If the direct removal throws, the item falls back to being marked so a later
                    ' commit can retry it.
                    e.MarkForRemoval()
                    ItemMarkedForRemoval = True
                End Try
                _Removing = False
                CommitChanges()
            End If
        End Sub

        Public Sub NotifyEndUpdate()
            Try
                ' Invoke runs the handlers synchronously on the UI thread. Exceptions are
                ' swallowed, including the case where there is no current Application.
                System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                         RaiseEvent CollectionChangedEndUpdate(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, "", -1))
                                                                     End Sub)
            Catch
            End Try
        End Sub

        Public Sub NotifyItemsRemoved()
            Try
                System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                         RaiseEvent CollectionChangedEndUpdate(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, "", -1))
                                                                     End Sub)
            Catch
            End Try
        End Sub


#Region "Disposer"
        Private disposedValue As Boolean

        ' Protected Implementation of Dispose pattern. 
        Protected Overloads Sub Dispose(disposing As Boolean)
            If disposedValue Then Return
            If disposing Then
                ' Free managed resources. 
            End If
            disposedValue = True
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#Region "WeakEventListener"
        ''' <summary>
        ''' Returning True reports every weak event as handled; nothing else is done with it.
        ''' </summary>
        Public Function ReceiveWeakEvent(managerType As Type, sender As Object, e As EventArgs) As Boolean Implements System.Windows.IWeakEventListener.ReceiveWeakEvent
            Return True
        End Function
#End Region

        Private Sub _AddItem(A As T)
            MyBase.Add(A)
        End Sub

        Private LoopCount As Integer
        ''' <summary>
        ''' LoopCount lets loops nest: after two LoopingStart calls, the first LoopingEnd leaves the
        ''' count at 1 and the collection still busy; the second brings it to 0 and commits.
        ''' </summary>
        Public Sub LoopingStart()
            _Looping = True
            LoopCount += 1
        End Sub

        Public Sub LoopingEnd()
            LoopCount -= 1
            ' An unmatched LoopingEnd is clamped at zero, so the counter never goes negative.
            If LoopCount < 0 Then LoopCount = 0
            If LoopCount = 0 Then
                _Looping = False
                CommitChanges()
            End If
        End Sub

        ''' <summary>
        ''' Clears every nesting level at once and commits, whatever the count was.
        ''' </summary>
        Public Sub LoopingReset()
            LoopCount = 0
            _Looping = False
            CommitChanges()
        End Sub

        Private Sub _RemoveItem(A As T)
            ' Removes through the base Remove rather than through this class's Remove, which would
            ' only mark the item again while the collection is busy.
            MyBase.Remove(A)
        End Sub

    End Class

End Namespace
