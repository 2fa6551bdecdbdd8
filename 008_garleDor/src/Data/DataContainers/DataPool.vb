' Holds BaseAbstract items in one observable collection and offers lookups, counts and filters
' over it. Items can be dropped at once, or marked first and removed later in one sweep.
' Subscription objects are shared among owners by key: AddIfNotExist either stores a new item with
' its owner key subscribed or adds that key to the matching pooled item. UnSubscribe strips a key
' and then removes items left without subscribers. LastChanged and LastRequestMade are set only by
' explicit calls and are read back as elapsed milliseconds.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data.DataContainers
Imports System.Linq
Imports System.Threading
Imports System.Windows.Threading

Namespace Data.DataContainers


<Serializable()>
Public NotInheritable Class DataPool
    ''' <summary>
    ''' The single store that every member reads and changes; lookups and removals skip Nothing
    ''' entries instead of failing on them.
    ''' </summary>
    Public Property Items As New GSObservableCollection
    ''' <summary>
    ''' Passes the end-of-update notice straight to the collection; nothing here tracks whether an
    ''' update was begun.
    ''' </summary>
    Public Sub NotifyEndUpdate()
        Me.Items.NotifyEndUpdate()
    End Sub
    Public Function AnyExist(e As AddInDataApplication.EnumDataSourceRoute) As Boolean
        ' Nothing entries are skipped, so an empty pool, or a pool holding only Nothing, returns
        ' False.
        Return Me.Items.Any(Function(x As BaseAbstract) x IsNot Nothing AndAlso x.DataSourceRoute = e)
    End Function
    Public Function Count(e As AddInDataApplication.EnumDataSourceRoute) As Integer
        Try
            ' Counts over a List copy of the items; any exception during the count yields 0
            ' instead of propagating.
            Return Me.Items.ToList.Where(Function(x As BaseAbstract) x IsNot Nothing AndAlso x.DataSourceRoute = e).Count
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the first item whose RowID matches by CommonShared.StringEquals, or Nothing when
    ''' none matches or the search throws.
    ''' </summary>
    Public Function GetByRowID(e As String)
        Try
            Return Me.Items.FirstOrDefault(Function(x As BaseAbstract) x IsNot Nothing AndAlso (CommonShared.StringEquals(x.RowID, e)))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Gets the object by ItemGUID.</summary>
    ''' <param name="e">The ItemGUID.</param>
    ''' <returns></returns>
    Public Function GetByItemGUID(e As String)
        ' Same as GetByRowID but matches ItemGUID; with duplicate GUIDs only the first in
        ' collection order is returned.
        Try
            Return Me.Items.FirstOrDefault(Function(x As BaseAbstract) x IsNot Nothing AndAlso (CommonShared.StringEquals(x.ItemGUID, e)))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>The items for which the condition holds, in a new collection (the pool is left as it is).</summary>
    Public Function GetAllByInCondition(f As Func(Of BaseAbstract, Boolean)) As GSObservableCollection
        ' The predicate sees only non-Nothing items, and because the loop walks a ToList copy, f
        ' may change the pool without disturbing the iteration.
        Dim r As New GSObservableCollection
        For Each x In Me.Items.ToList
            If x IsNot Nothing AndAlso f(x) Then r.Add(x)
        Next
        Return r
    End Function

#Region "RemoveByDataOwnerKey"

    ''' <summary>
    ''' A Nothing key returns at once, so items without an owner key are never removed here; an
    ''' exception stops the loop, but items already removed stay removed.
    ''' </summary>
    Public Sub RemoveItemsByDataOwnerKey(ByVal DataOwnerKey As String)
        Try
            If DataOwnerKey Is Nothing Then Exit Sub
            Me.Items.ForLoopSafeForRemoval(Sub(x As BaseAbstract)
                                               If x Is Nothing Then Exit Sub
                                               If CommonShared.StringEquals(x.DataOwnerKey, DataOwnerKey) Then
                                                   Me.Items.Remove(x)
                                               End If
                                           End Sub)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Removes every item that IsTheSame reports as matching e, not just the first, so duplicates
    ''' all go.
    ''' </summary>
    Public Sub RemoveTheSame(ByVal e As SuperBaseAbstract)
        Try
            Me.Items.ForLoopSafeForRemoval(Sub(x As BaseAbstract)
                                               If x Is Nothing Then Exit Sub
                                               If x.IsTheSame(e) Then
                                                   Me.Items.Remove(x)
                                               End If
                                           End Sub)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' First half of a mark-and-sweep: items are only flagged here and stay in the pool until
    ''' RemoveAllByMarkedForRemoval runs.
    ''' </summary>
    Public Sub MarkAllForRemoval()
        Try
            Me.Items.ForLoopSafeForRemoval(Sub(x As BaseAbstract)
                                               If x Is Nothing Then Exit Sub
                                               x.MarkForRemoval()
                                           End Sub)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Second half of the sweep: drops every item whose MarkedForRemoval flag was set by
    ''' MarkAllForRemoval, MarkByItemGUID or MarkForRemovalByOwner.
    ''' </summary>
    Public Sub RemoveAllByMarkedForRemoval()
        Try
            Me.Items.ForLoopSafeForRemoval(Sub(x As BaseAbstract)
                                               If x Is Nothing Then Exit Sub
                                               If x.MarkedForRemoval Then Me.Items.Remove(x)
                                           End Sub)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Flags every item whose ItemGUID matches, without removing it; RemoveByItemGUID falls back to
    ''' this when direct removal throws.
    ''' </summary>
    Public Sub MarkByItemGUID(ByVal e As String)
        Try
            Me.Items.ForLoopSafeForRemoval(Sub(x As BaseAbstract)
                                               If x Is Nothing Then Exit Sub
                                               If CommonShared.StringEquals(x.ItemGUID, e) Then x.MarkForRemoval()
                                           End Sub)
        Catch
        End Try
    End Sub

    ''' <summary>Marks all objects that belong to the Data Owner for removal.</summary>
    ''' <param name="e"></param>
    Public Sub MarkForRemovalByOwner(ByVal e As String)
        ' In VB, comparing a String to Nothing with = also matches an empty string, so an empty
        ' key exits here too.
        If e = Nothing Then Exit Sub
        Try
            Me.Items.ForLoopSafeForRemoval(Sub(x As BaseAbstract)
                                               If x Is Nothing Then Exit Sub
                                               If CommonShared.StringEquals(x.DataOwnerKey, e) Then
                                                   x.MarkForRemoval()
                                               End If
                                           End Sub)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Removes every item with the given ItemGUID; if removal throws partway, the matching items
    ''' still present are marked instead, so a later RemoveAllByMarkedForRemoval can drop them.
    ''' </summary>
    Public Sub RemoveByItemGUID(ByVal e As String)
        Try
            Me.Items.ForLoopSafeForRemoval(Sub(x As BaseAbstract)
                                               If x Is Nothing Then Exit Sub
                                               If CommonShared.StringEquals(x.ItemGUID, e) Then
                                                   Me.Items.Remove(x)
                                               End If
                                           End Sub)
        Catch
            Me.MarkByItemGUID(e)
        End Try
    End Sub

    Public Sub RemoveByItemGUID(ByVal e As BaseAbstract)
        ' e must not be Nothing, because its ItemGUID is read before any check.
        Me.RemoveByItemGUID(e.ItemGUID)
    End Sub

#End Region

#Region "LastRequestMade"

    ''' <summary>
    ''' Starts one hour above Date.MinValue; until the first stamp, the elapsed-time reads return a
    ''' very large number.
    ''' </summary>
    Private _LastRequestMade As Date = Date.MinValue.AddHours(1)
    Public ReadOnly Property LastRequestMade As Date
        Get
            Return Me._LastRequestMade
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds from d to the local Now, narrowed from Double to Single; a d one second ago
    ''' gives about 1000, and a future d gives a negative value.
    ''' </summary>
    Public Function GetElaspedTime(d As Date) As Single
        Return (Now - d).TotalMilliseconds
    End Function
    Public Function GetLastChangedElaspedInMilliseconds() As Single
        Return GetElaspedTime(Me._LastChanged)
    End Function
    Public Function GetLastRequestMadeElaspedInMilliseconds() As Single
        Return GetElaspedTime(Me._LastRequestMade)
    End Function

#End Region

#Region "LastChanged"

    ''' <summary>
    ''' Changed only by NotifyChange; adding or removing items does not update it.
    ''' </summary>
    Private _LastChanged As Date = Date.MinValue.AddHours(1)
    Public ReadOnly Property LastChanged As Date
        Get
            Return Me._LastChanged
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Lets the caller set or backdate the request time; the parameterless overload uses Now.
    ''' </summary>
    Public Sub TimeStampLastRequestMade(ByVal d As Date)
        Me._LastRequestMade = d
    End Sub

    Public Sub TimeStampLastRequestMade()
        Me._LastRequestMade = Now
    End Sub

    Private Sub LastChangedStamp()
        Me._LastChanged = Now
    End Sub

    Public Sub NotifyChange()
        Me.LastChangedStamp()
    End Sub

    ''' <summary>
    ''' The Dispatcher of the thread that builds the pool, or Nothing if that thread has none;
    ''' marked NonSerialized so it is not written out with the pool.
    ''' </summary>
    <NonSerialized()>
    Private Dispatcher As Windows.Threading.Dispatcher = System.Windows.Threading.Dispatcher.FromThread(Thread.CurrentThread)
    ''' <summary>
    ''' Adds directly to Items on the calling thread; Dispatcher is not used here.
    ''' </summary>
    Private Sub AddThreadSafe(ByVal r As BaseAbstract)
        Me.Items.Add(r)
    End Sub
    Public Function AddIfNotExistByGUID(ByVal O As BaseAbstract) As Boolean
        ' Existence is judged by ItemGUID alone, unlike AddIfNotExist, which uses Exist; returns
        ' True only when the item was added.
        If Me.Items.ExistByGuid(O.ItemGUID) = False Then
            Me.AddThreadSafe(O)
            Return True
        End If
        Return False
    End Function

    Public Function Exist(ByVal O As BaseAbstract) As Boolean
        Return Me.Items.Exist(O)
    End Function

    Friend Sub RemoveAllUnSubscribedThreadSafe()
        Try
            Me.Items.ForLoopSafeForRemoval(Sub(x As SubscriptionObject)
                                               If x IsNot Nothing AndAlso x.HasNoSubscribers Then Me.Items.Remove(x)
                                           End Sub)
        Catch
        End Try
    End Sub

    Friend Sub RemoveAllUnSubscribed()
        Try
            ' Without a dispatcher the sweep runs now on the calling thread; otherwise BeginInvoke
            ' queues it on the dispatcher's thread, so items may still be present when UnSubscribe
            ' returns.
            If Me.Dispatcher Is Nothing Then
                RemoveAllUnSubscribedThreadSafe()
            Else
                Me.Dispatcher.BeginInvoke(New Action(AddressOf RemoveAllUnSubscribedThreadSafe))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Takes Key off every item but leaves unsubscribed items in the pool; UnSubscribe adds the
    ''' removal step.
    ''' </summary>
    Public Sub UnSubscribeOnly(ByVal Key As String)
        If Key = Nothing Then Exit Sub
        Me.Items.ForLoopSafeForRemoval(Sub(x As SubscriptionObject)
                                           If x IsNot Nothing Then x.UnSubscribe(Key)
                                       End Sub)
    End Sub

    Public Sub UnSubscribe(ByVal Key As String)
        If Key = Nothing Then Exit Sub
        ' Order matters: keys are dropped before the sweep, otherwise items losing their last
        ' subscriber would survive it.
        Me.UnSubscribeOnly(Key)
        Me.RemoveAllUnSubscribed()
    End Sub

    Friend Sub UnSubscribe(ByVal O As SubscriptionObject, ByVal Key As String)
        Try
            ' Only the first item that IsTheSame matches loses the key; any exception is
            ' swallowed.
            Dim o2 As SubscriptionObject = Me.Items.FirstOrDefault(Function(e As SubscriptionObject) e IsNot Nothing AndAlso e.IsTheSame(O))
            If o2 IsNot Nothing Then o2.UnSubscribe(Key)
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub SubscribeToExistingItem(ByVal O As SubscriptionObject, ByVal Key As String)
        Try
            ' Adds Key to the pooled item equal to O, not to O itself, so the subscription lives
            ' on the pooled instance.
            Dim o2 As SubscriptionObject = Me.Items.FirstOrDefault(Function(e As BaseAbstract) e IsNot Nothing AndAlso e.IsTheSame(O))
            If o2 IsNot Nothing Then
                o2.Subscribe(Key)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Friend Function GetBySubscription(ByVal Key As String) As List(Of BaseAbstract)
        ' Returns a new List of the pooled items whose Subscribers contain Key.
        Return Me.Items.ToList.Where(Function(o As SubscriptionObject) o IsNot Nothing AndAlso o.Subscribers.Contains(Key)).ToList
    End Function

    Public Function AddIfNotExist(ByVal O As SubscriptionObject) As Boolean
        Return AddIfNotExist(O, Nothing)
    End Function

    Public Function AddIfNotExist(ByVal O As SubscriptionObject, ByVal OwnerKey As String) As Boolean
        If O Is Nothing Then Return False

        ' Invalid objects are rejected without subscribing, and return False just as a duplicate
        ' does.
        If O.IsValid = False Then Return False
        ' Count = 0 short-circuits the Exist check on an empty pool.
        If Me.Items.Count = 0 OrElse Me.Exist(O) = False Then
            ' A DataOwnerKey already set on O is kept, and OwnerKey fills it only when empty;
            ' OwnerKey is subscribed in both cases.
            If O.DataOwnerKey = Nothing Then O.DataOwnerKey = OwnerKey
            O.Subscribe(OwnerKey)
            Me.AddThreadSafe(O)
            Return True
        Else
            'this object already exists so we need to subscribe to it
            Me.SubscribeToExistingItem(O, OwnerKey)
            Return False
        End If
    End Function


    Public Function UpdateIfExist(ByVal l As System.Collections.ObjectModel.ObservableCollection(Of SubscriptionObject)) As Boolean
        Dim nbrFound As Boolean = False
        ' Every element is processed with no early exit; the result is True if at least one
        ' element matched a pooled item.
        For Each O As SubscriptionObject In l
            If Me.UpdateIfExist(O) Then nbrFound = True
        Next
        Return nbrFound
    End Function

    Public Function UpdateIfExist(ByVal O As SubscriptionObject) As Boolean
        ' Exit Function in a Boolean function returns False when the pool is empty.
        If Me.Items.Count = 0 Then Exit Function
        Try
            Dim o2 As SubscriptionObject = Me.Items.FirstOrDefault(Function(e As BaseAbstract) e IsNot Nothing AndAlso e.IsTheSame(O))
            If o2 IsNot Nothing Then
                With O
                    ' Order matters: O first takes the pooled item's subscriptions and ItemGUID,
                    ' so the values then copied back into the pooled item carry its own
                    ' subscriptions and GUID rather than O's.
                    .SubscriptionsCopyFrom(o2)
                    .ItemGUID = o2.ItemGUID
                End With
                o2.CopyFrom(O)
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

    Public Sub CopyFrom(ByVal l As List(Of BaseAbstract))
        ' Each non-Nothing item goes through AddIfNotExist under its own DataOwnerKey, so a pooled
        ' equal gains that key as a subscriber instead of being duplicated.
        l.ForEach(Sub(x As BaseAbstract)
                      If x IsNot Nothing Then
                          Me.AddIfNotExist(x, x.DataOwnerKey)
                      End If
                  End Sub)
    End Sub

End Class
End Namespace
