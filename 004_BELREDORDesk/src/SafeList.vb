Imports System.Threading

''' <summary>
''' Each call takes the lock on its own, so sequences such as Contains followed by Add are not
''' atomic.
''' </summary>
Public Class SafeList(Of T)
    Implements IList(Of T)
    Private _rwLock As New ReaderWriterLock()

    ''' <summary>
    ''' Both enumerators walk a copy taken under the lock, so a concurrent write does not disturb
    ''' the iteration.
    ''' </summary>
    Public Function GetEnumeratorGeneric() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Using Reader As AcquireReadLock = New AcquireReadLock(Me._rwLock)
            Return New List(Of T)(Me._list).GetEnumerator()
        End Using
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Using Reader As AcquireReadLock = New AcquireReadLock(Me._rwLock)
            Return New List(Of T)(Me._list).GetEnumerator()
        End Using
    End Function

    Private _list As New List(Of T)()

    Public Sub Add(ByVal item As T) Implements ICollection(Of T).Add
        Using Writer As AcquireWriteLock = New AcquireWriteLock(Me._rwLock)
            Me._list.Add(item)
        End Using
    End Sub

    Public Sub Clear() Implements ICollection(Of T).Clear
        Using Writer As AcquireWriteLock = New AcquireWriteLock(Me._rwLock)
            Me._list.Clear()
        End Using
    End Sub

    Public Function Contains(ByVal item As T) As Boolean Implements ICollection(Of T).Contains
        Using Reader As AcquireReadLock = New AcquireReadLock(Me._rwLock)
            Return Me._list.Contains(item)
        End Using
    End Function

    ''' <summary>
    ''' The snapshot is taken under the read lock; array needs room from arrayIndex on or
    ''' Array.CopyTo throws.
    ''' </summary>
    Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
        Using Reader As AcquireReadLock = New AcquireReadLock(Me._rwLock)
            Me._list.ToArray().CopyTo(array, arrayIndex)
        End Using
    End Sub

    Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count
        Get
            Using Reader As AcquireReadLock = New AcquireReadLock(Me._rwLock)
                Return Me._list.Count
            End Using
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Sub RemoveAt(index As Integer) Implements IList(Of T).RemoveAt
        Using Writer As AcquireWriteLock = New AcquireWriteLock(Me._rwLock)
            Me._list.RemoveAt(index)
        End Using
    End Sub

    Public Sub Insert(index As Integer, item As T) Implements IList(Of T).Insert
        Using Writer As AcquireWriteLock = New AcquireWriteLock(Me._rwLock)
            Me._list.Insert(index, item)
        End Using
    End Sub

    ''' <summary>
    ''' Takes the exclusive lock, so it waits for and blocks all readers.
    ''' </summary>
    Public Function IndexOf(item As T) As Integer Implements IList(Of T).IndexOf
        Using Writer As AcquireWriteLock = New AcquireWriteLock(Me._rwLock)
            Return Me._list.IndexOf(item)
        End Using
    End Function

    ''' <summary>
    ''' A bad index throws from the inner List; Using still releases the lock.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As T Implements IList(Of T).Item
        Get
            Using Reader As AcquireReadLock = New AcquireReadLock(Me._rwLock)
                Return Me._list(index)
            End Using
        End Get
        Set(value As T)
            Using Writer As AcquireWriteLock = New AcquireWriteLock(Me._rwLock)
                Me._list(index) = value
            End Using
        End Set
    End Property

    Public Function Remove(ByVal item As T) As Boolean Implements ICollection(Of T).Remove
        Using Writer As AcquireWriteLock = New AcquireWriteLock(Me._rwLock)
            Return Me._list.Remove(item)
        End Using
    End Function

#Region "Lock Wrapper Classes"
    ''' <summary>
    ''' Holds the writer lock from construction until the first Dispose; later Dispose calls do
    ''' nothing.
    ''' </summary>
    Private Class AcquireWriteLock
        Implements IDisposable
        Private _rwLock As New ReaderWriterLock()

        Sub New(ByVal rwLock As ReaderWriterLock)
            Me._rwLock = rwLock
            ' -1 is an infinite timeout, so this waits as long as another thread holds the lock.
            Me._rwLock.AcquireWriterLock(-1)
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean = False ' To detect redundant calls

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    Me._rwLock.ReleaseWriterLock()
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Read guard; can also be taken by a thread that already holds the writer lock.
    ''' </summary>
    Private Class AcquireReadLock
        Implements IDisposable
        Private _rwLock As New ReaderWriterLock()

        Sub New(ByVal rwLock As ReaderWriterLock)
            Me._rwLock = rwLock
            Me._rwLock.AcquireReaderLock(-1)
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean = False ' To detect redundant calls

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' ReaderWriterLock counts a read request from the writer thread as another
                    ' writer hold, so that hold has to be released as a writer.
                    If Me._rwLock.IsWriterLockHeld Then
                        Me._rwLock.ReleaseWriterLock()
                    End If

                    If Me._rwLock.IsReaderLockHeld Then
                        Me._rwLock.ReleaseReaderLock()
                    End If
                End If

            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
#End Region
End Class
