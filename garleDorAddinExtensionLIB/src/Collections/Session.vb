Namespace Collections

    ''' <summary>
    ''' Values an add-in keeps between runs, by name (any case); reading a missing name gives the
    ''' default the caller passes.
    ''' </summary>
    <Serializable()> Public Class Session

        Private ReadOnly _Items As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(Key As String, Optional DefaultValue As Object = Nothing) As Object
            Get
                Dim v As Object = Nothing
                ' A null or missing key returns the caller's DefaultValue without storing it, so
                ' Item("x", 5) on an empty session gives 5 and Count stays 0.
                If Key IsNot Nothing AndAlso _Items.TryGetValue(Key, v) Then Return v
                Return DefaultValue
            End Get
            Set(value As Object)
                ' Assignment adds or replaces the entry; because keys ignore case, setting "Limit"
                ' after "limit" overwrites the same value.
                _Items(Key) = value
            End Set
        End Property

        Public Property Values(Key As String, Optional DefaultValue As Object = Nothing) As Object
            Get
                ' Values reads and writes through Item, so both share one store and the same
                ' defaults.
                Return Item(Key, DefaultValue)
            End Get
            Set(value As Object)
                Item(Key) = value
            End Set
        End Property

        Public Function ContainsKey(Key As String) As Boolean
            ' A null key answers False here instead of reaching the dictionary, which would throw.
            Return Key IsNot Nothing AndAlso _Items.ContainsKey(Key)
        End Function

        Public Function Remove(Key As String) As Boolean
            Dim v As Object = Nothing
            ' TryRemove needs an out slot; the removed value is discarded and only success is
            ' returned.
            Return Key IsNot Nothing AndAlso _Items.TryRemove(Key, v)
        End Function

        Public Sub Clear()
            _Items.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Items.Count
            End Get
        End Property

    End Class

End Namespace
