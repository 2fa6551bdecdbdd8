Namespace Abstracts

    ''' <summary>
    ''' An item of the data pools (a quote, a chart request, an order list ...) that several
    ''' owners may want: each owner subscribes with its key, and the pool drops the item when no
    ''' subscriber is left.
    ''' </summary>
    <Serializable()> Public Class SubscriptionObject
        Inherits BaseAbstract

        Public Enum EnumDataOrigin
            GS_User_Interface
            Indicator_Engines
        End Enum

        Public Property Origin As EnumDataOrigin
        Public Property Subscribers As New List(Of String)

        ''' <summary>Adds the owner key once.</summary>
        Public Sub Subscribe(Key As String)
            SyncLock Subscribers
                If Not Subscribers.Contains(Key) Then Subscribers.Add(Key)
            End SyncLock
        End Sub

        Public Sub UnSubscribe(Key As String)
            SyncLock Subscribers
                Subscribers.Remove(Key)
            End SyncLock
        End Sub

        ''' <summary>Data that is not kept in the pools (asked for once).</summary>
        Public Property IsTempData As Boolean

        ''' <summary>Takes the subscribers of e that this object lacks.</summary>
        Public Sub SubscriptionsCopyFrom(e As SubscriptionObject)
            If e Is Nothing Then Exit Sub
            For Each k In e.Subscribers.ToList
                Subscribe(k)
            Next
        End Sub

        Public Function HasNoSubscribers() As Boolean
            Return Subscribers.Count = 0
        End Function

    End Class

End Namespace
