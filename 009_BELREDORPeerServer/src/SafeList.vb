' Implements IList(Of T) over a private List(Of T) guarded by one ReaderWriterLock. Reads take a
' shared reader lock, and changes take the exclusive writer lock. Two nested disposable helpers
' acquire the lock when constructed and release it in Dispose, so each Using block frees the lock
' even if the wrapped List call throws. Enumeration and CopyTo work on snapshots taken under the
' lock, so callers iterate without holding it.
Imports System.Threading

Class SafeList(Of T)
    Implements IList(Of T)

    Private _rwLock As New ReaderWriterLock
    Private _dict As New List(Of T)

    ''' <summary>
    ''' Acquires the writer lock on construction, waiting with no time limit (-1), and releases it
    ''' in Dispose.
    ''' </summary>
    Private Class AcquireWriteLock
        Implements IDisposable

        Private _rwLock As New ReaderWriterLock

        Sub New(ByVal rwLock As ReaderWriterLock)
            _rwLock = rwLock
            _rwLock.AcquireWriterLock(-1)
        End Sub

        ' IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        ''' <summary>
        ''' disposedValue makes a second Dispose a no-op, so the lock is released only once per
        ''' acquisition.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    _rwLock.ReleaseWriterLock()

                End If

            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Acquires a reader lock on construction, also waiting with no time limit.
    ''' </summary>
    Private Class AcquireReadLock
        Implements IDisposable

        Private _rwLock As New ReaderWriterLock

        Sub New(ByVal rwLock As ReaderWriterLock)
            _rwLock = rwLock
            _rwLock.AcquireReaderLock(-1)
        End Sub

        ' IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then

                    ' If the same thread already holds the writer lock, ReaderWriterLock counts
                    ' the reader request as another writer acquisition, not as a reader lock, so
                    ' that case must be released as a writer lock.
                    If _rwLock.IsWriterLockHeld Then
                        _rwLock.ReleaseWriterLock()
                    End If
                    If _rwLock.IsReaderLockHeld Then
                        _rwLock.ReleaseReaderLock()
                    End If

                End If

            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class

    Public Sub Add(ByVal item As T) Implements System.Collections.Generic.ICollection(Of T).Add
        Using writeLock As New AcquireWriteLock(_rwLock)
            _dict.Add(item)
        End Using
    End Sub

    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of T).Clear
        Using writeLock As New AcquireWriteLock(_rwLock)
            _dict.Clear()
        End Using
    End Sub

    Public Function Contains(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
        Using readLock As New AcquireReadLock(_rwLock)
            Return _dict.Contains(item)
        End Using
    End Function

    Public Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
        Using readLock As New AcquireReadLock(_rwLock)
            ' Copies from a ToArray snapshot. If the array is too small from arrayIndex onward,
            ' Array.CopyTo throws, and the lock is still released.
            _dict.ToArray.CopyTo(array, arrayIndex)
        End Using
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of T).Count
        Get
            ' The count may be stale as soon as the lock is released, so Count followed by Item is
            ' not atomic.
            Using readLock As New AcquireReadLock(_rwLock)
                Return _dict.Count
            End Using
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
        Get
            ' The list always accepts changes.
            Return False
        End Get
    End Property

    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of T).RemoveAt
        ' Despite the variable name, this takes the exclusive writer lock. An index out of range
        ' throws from List, and the Using block still releases the lock.
        Using readLock As New AcquireWriteLock(_rwLock)
            _dict.RemoveAt(index)
        End Using
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal item As T) Implements System.Collections.Generic.IList(Of T).Insert
        Using readLock As New AcquireWriteLock(_rwLock)
            _dict.Insert(index, item)
        End Using
    End Sub

    Public Function IndexOf(ByVal item As T) As Integer Implements System.Collections.Generic.IList(Of T).IndexOf
        ' This lookup takes the exclusive lock too, so it blocks concurrent readers while it runs.
        Using readLock As New AcquireWriteLock(_rwLock)
            Return _dict.IndexOf(item)
        End Using
    End Function

    Public Property Item(ByVal index As Integer) As T Implements System.Collections.Generic.IList(Of T).Item
        Get
            Using readLock As New AcquireReadLock(_rwLock)
                Return _dict.Item(index)
            End Using
        End Get
        Set(ByVal value As T)
            Using writeLock As New AcquireWriteLock(_rwLock)
                _dict.Item(index) = value
            End Using
        End Set
    End Property

    Public Function Remove(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove
        Using writeLock As New AcquireWriteLock(_rwLock)
            ' Returns False when the item is not present.
            Return _dict.Remove(item)
        End Using
    End Function

    Public Function GetEnumeratorGeneric() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
        Using readLock As New AcquireReadLock(_rwLock)
            ' The list is copied under the read lock and the enumerator walks the copy. Iteration
            ' therefore holds no lock, and changes made meanwhile neither appear nor make it
            ' throw.
            Return New List(Of T)(_dict).GetEnumerator()
        End Using
    End Function

    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Using readLock As New AcquireReadLock(_rwLock)
            ' Non-generic enumeration uses the same snapshot approach.
            Return New List(Of T)(_dict).GetEnumerator()
        End Using
    End Function

End Class
