Namespace Client

    ''' <summary>A dictionary that many threads may use at once; Copy gives a snapshot of the values.</summary>
    Public Class SafeDictionary(Of TKey, TValue)
        Implements IEnumerable(Of KeyValuePair(Of TKey, TValue))

        Private ReadOnly _items As New Dictionary(Of TKey, TValue)
        Private ReadOnly _lock As New Object

        Default Public Property Item(key As TKey) As TValue
            Get
                SyncLock _lock
                    Return _items(key)
                End SyncLock
            End Get
            Set(value As TValue)
                SyncLock _lock
                    _items(key) = value
                End SyncLock
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _lock
                    Return _items.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Keys As List(Of TKey)
            Get
                SyncLock _lock
                    Return _items.Keys.ToList()
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Values As List(Of TValue)
            Get
                SyncLock _lock
                    Return _items.Values.ToList()
                End SyncLock
            End Get
        End Property

        Public Sub Add(key As TKey, value As TValue)
            SyncLock _lock
                _items.Add(key, value)
            End SyncLock
        End Sub

        Public Function Remove(key As TKey) As Boolean
            SyncLock _lock
                Return _items.Remove(key)
            End SyncLock
        End Function

        Public Function ContainsKey(key As TKey) As Boolean
            SyncLock _lock
                Return _items.ContainsKey(key)
            End SyncLock
        End Function

        Public Function TryGetValue(key As TKey, ByRef value As TValue) As Boolean
            SyncLock _lock
                Return _items.TryGetValue(key, value)
            End SyncLock
        End Function

        Public Sub Clear()
            SyncLock _lock
                _items.Clear()
            End SyncLock
        End Sub

        Public Function Copy() As TValue()
            SyncLock _lock
                Return _items.Values.ToArray()
            End SyncLock
        End Function

        Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
            SyncLock _lock
                Return _items.ToList().GetEnumerator()
            End SyncLock
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
