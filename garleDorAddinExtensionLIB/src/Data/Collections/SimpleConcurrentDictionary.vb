Namespace Data.Collections

    ''' <summary>A thread-safe dictionary with the plain Add of a Dictionary (an existing key is replaced).</summary>
    Public Class SimpleConcurrentDictionary(Of TKey, TValue)
        Inherits System.Collections.Concurrent.ConcurrentDictionary(Of TKey, TValue)

        Public Function Remove(Key As TKey) As Boolean
            Dim v As TValue = Nothing
            Return TryRemove(Key, v)
        End Function

        Public Sub Add(Key As TKey, Value As TValue)
            Me(Key) = Value
        End Sub

    End Class

End Namespace
