''' <summary>A dictionary that locks around every call, shared by the server's collections.</summary>
Public Class SafeDictionary(Of TKey, TValue)
    Private ReadOnly _dict As New Dictionary(Of TKey, TValue)

    Public Sub Add(key As TKey, value As TValue)
        SyncLock _dict
            _dict.Add(key, value)
        End SyncLock
    End Sub

    Public Sub Remove(key As TKey)
        SyncLock _dict
            _dict.Remove(key)
        End SyncLock
    End Sub

    Public Function ContainsKey(key As TKey) As Boolean
        SyncLock _dict
            Return _dict.ContainsKey(key)
        End SyncLock
    End Function

    ''' <summary>The value under key, or the default when the key is absent; setting adds or replaces.</summary>
    Default Public Property Item(key As TKey) As TValue
        Get
            SyncLock _dict
                Dim v As TValue = Nothing
                _dict.TryGetValue(key, v)
                Return v
            End SyncLock
        End Get
        Set(value As TValue)
            SyncLock _dict
                _dict(key) = value
            End SyncLock
        End Set
    End Property

    Public Function Count() As Integer
        SyncLock _dict
            Return _dict.Count
        End SyncLock
    End Function

    Public Sub Clear()
        SyncLock _dict
            _dict.Clear()
        End SyncLock
    End Sub

    ''' <summary>A snapshot of the values, safe to loop over while others change the dictionary.</summary>
    Public Function Copy() As TValue()
        SyncLock _dict
            Return _dict.Values.ToArray()
        End SyncLock
    End Function
End Class
